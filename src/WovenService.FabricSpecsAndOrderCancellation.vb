' Web methods that save, delete and fetch order cancellations, fabric specs and trim specs through
' stored procedures, passing data in and out as XML. Each public method calls MakeConnect to open
' the shared SqlCon and calls DisposeConnect in its Finally block. The write methods run their
' statements inside the shared sqlTran field, and SQL errors come back to the caller as message
' text. The read methods fill a DataSet and turn it into XML with GetXMLDoc. Cancellation saving
' also relies on VOrderCancellationUpdate running on that same connection and transaction.
Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.Xml
Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Ipo - Fabric"

#Region " Order Cancellation ... Save - Update "
    ''' <summary>
    ''' Saves one cancellation as a header plus colour-level and size-level detail rows, all in a
    ''' single transaction. On success it returns the cancel id as text; on a SqlException it
    ''' returns the error message instead.
    ''' </summary>
    <WebMethod(Description:="Saving the ORder Cancellation")> Public Function VOrderCancellationSave(ByVal xmlDoc As XmlDocument) As String
        Dim i As Integer
        Dim sqlCmd As SqlClient.SqlCommand
        Dim iCancelId As Integer
        Dim K, L As Long
        Dim DSet As DataSet = New DataSet

        ' cnvtToDs must give table 0 as the header, table 1 as the colour rows and table 2 as the
        ' size rows. Only row 0 of the header table is read.
        DSet = cnvtToDs(xmlDoc)

        Dim sqlParam As SqlClient.SqlParameter
        Dim strSave As String

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            sqlCmd = New SqlClient.SqlCommand
            sqlParam = New SqlClient.SqlParameter
            Dim parm As New SqlParameter
            With sqlCmd
                .Connection = Me.SqlCon
                .CommandText = "VOrderCancelHdrSave"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            With DSet.Tables(0)

                ' i is still 0 here, so the header always comes from row 0. For any OpType other
                ' than "New", bordCancelUpd runs with type 0 inside the open transaction before
                ' the header procedure, so a rollback undoes it as well.
                If Not Trim(.Rows(i).Item("OpType")) = "New" Then VOrderCancellationUpdate(Val(.Rows(i).Item("CancelId")), 0)
                With parm
                    .ParameterName = "@CancelId"
                    ' InputOutput sends the existing id (Val gives 0 for a blank id) and lets
                    ' VOrderCancelHdrSave write back the id it uses. That returned id is read
                    ' after execution.
                    .Direction = ParameterDirection.InputOutput
                    .DbType = DbType.Int64
                    .Value = Val(DSet.Tables(0).Rows(i).Item("CancelId"))
                End With
                sqlParam = sqlCmd.Parameters.Add(parm)

                sqlParam = sqlCmd.Parameters.Add("@CancelDt", Trim(.Rows(i).Item("CancelDt")))
                sqlParam = sqlCmd.Parameters.Add("@Orderid", Val(.Rows(i).Item("Orderid")))
                sqlParam = sqlCmd.Parameters.Add("@Reason", Trim(.Rows(i).Item("Reason")))
                sqlParam = sqlCmd.Parameters.Add("@TotQty", Val(.Rows(i).Item("TotQty")))
                sqlParam = sqlCmd.Parameters.Add("@TotHoldQty", Val(.Rows(i).Item("TotHoldQty")))
                sqlParam = sqlCmd.Parameters.Add("@Cancelby", Val(.Rows(i).Item("Cancelby")))
                sqlParam = sqlCmd.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                sqlCmd.ExecuteNonQuery()
                ' This id ties every detail row to the header; for a "New" save it is the value
                ' the procedure produced.
                iCancelId = parm.Value
                ' The trimmed OpType decides whether the detail loops and the post-commit update
                ' run.
                strSave = Trim(.Rows(i).Item("OpType"))
            End With
            ' A "Delete" writes only the header call, so tables 1 and 2 are never read.
            If Not strSave = "Delete" Then
                With DSet.Tables(1)
                    For i = 0 To .Rows.Count - 1
                        sqlCmd = New SqlClient.SqlCommand
                        sqlParam = New SqlClient.SqlParameter
                        With sqlCmd
                            .Connection = SqlCon
                            .CommandText = "VOrderCancelDtlSave"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With

                        ' Every colour row uses iCancelId rather than any id in the row itself, so
                        ' the rows follow the header even when the header was just created.
                        sqlParam = sqlCmd.Parameters.Add("@CancelId", iCancelId)
                        sqlParam = sqlCmd.Parameters.Add("@ColorId", Val(.Rows(i).Item("ColorId")))
                        sqlParam = sqlCmd.Parameters.Add("@CancelQty", Val(.Rows(i).Item("CancelQty")))
                        sqlParam = sqlCmd.Parameters.Add("@HoldQty", Val(.Rows(i).Item("HoldQty")))
                        sqlParam = sqlCmd.Parameters.Add("@Slno", Val(.Rows(i).Item("Slno")))
                        sqlCmd.ExecuteNonQuery()
                    Next
                End With
            End If
            If Not strSave = "Delete" Then
                ' Size rows are keyed by colour and size; for example, colour 3 with sizes "M" and
                ' "L" gives two calls, both with the same iCancelId.
                With DSet.Tables(2)
                    For i = 0 To .Rows.Count - 1
                        sqlCmd = New SqlClient.SqlCommand
                        sqlParam = New SqlClient.SqlParameter
                        With sqlCmd
                            .Connection = SqlCon
                            .CommandText = "VOrderCancelDtlSizeSave"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With

                        sqlParam = sqlCmd.Parameters.Add("@CancelId", iCancelId)
                        sqlParam = sqlCmd.Parameters.Add("@ColorId", Val(.Rows(i).Item("ColorId")))
                        sqlParam = sqlCmd.Parameters.Add("@ASize", Trim(.Rows(i).Item("ASize")))
                        sqlParam = sqlCmd.Parameters.Add("@CancelQty", Val(.Rows(i).Item("CancelQty")))
                        sqlParam = sqlCmd.Parameters.Add("@HoldQty", Val(.Rows(i).Item("HoldQty")))
                        sqlParam = sqlCmd.Parameters.Add("@SizeSlno", Val(.Rows(i).Item("SizeSlno")))
                        sqlCmd.ExecuteNonQuery()
                    Next
                End With
            End If
            ' The header and all detail rows become visible together here; any SqlException before
            ' this point leaves none of them saved.
            sqlTran.Commit()
            ' The type 1 update runs only after the commit and is skipped for "Delete".
            If Not strSave = "Delete" Then VOrderCancellationUpdate(iCancelId, 1)
            VOrderCancellationSave = iCancelId.ToString
        Catch sqlexp As SqlException
            ' The Rollback runs only when a transaction exists and still has a connection. An
            ' exception that is not a SqlException is not caught here and reaches the caller once
            ' Finally has run.
            If sqlTran IsNot Nothing AndAlso sqlTran.Connection IsNot Nothing Then sqlTran.Rollback()
            VOrderCancellationSave = sqlexp.Message
        Finally
            ' Clearing sqlTran lets the next method that uses the shared field start a fresh
            ' transaction.
            DisposeConnect()
            sqlParam = Nothing : sqlCmd = Nothing : sqlTran = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Needs SqlCon already open and sqlTran set by the caller. It opens no connection of its own,
    ''' and it passes its exceptions on to the caller.
    ''' </summary>
    Public Function VOrderCancellationUpdate(ByVal cancelid As Long, ByVal type As Integer) As XmlDocument
        Dim sqlCmd As SqlClient.SqlCommand
        Dim sqlParam As SqlClient.SqlParameter = New SqlClient.SqlParameter
        DS = New DataSet
        Dim K As Long
        Try
            sqlCmd = New SqlClient.SqlCommand
            sqlParam = New SqlClient.SqlParameter
            With sqlCmd
                .Connection = SqlCon
                ' bordCancelUpd takes the cancel id together with a type flag, which is 0 or 1 in
                ' the calls from VOrderCancellationSave.
                .CommandText = "bordCancelUpd"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            ' Val turns the Long into a Double, so an id such as 42 is sent as 42.0 with an
            ' inferred numeric type.
            sqlParam = sqlCmd.Parameters.Add("@CancelId", Val(cancelid))
            sqlParam = sqlCmd.Parameters.Add("@Type", type)
            SqlDataAdap = New SqlClient.SqlDataAdapter(sqlCmd)
            ' This runs on the caller's connection and inside its transaction, if one is set.
            sqlCmd.ExecuteNonQuery()

        Catch ex As Exception
            ' Throw with no argument rethrows the exception and keeps its original stack trace for
            ' the caller's handler.
            Throw
        End Try
    End Function


#End Region
#End Region

#Region " Fabric Spec Retrieve - Save - Delete  - (XML)"
    ''' <summary>
    ''' Returns the fabric spec data set for one Ipo number as XML, with the DataSet named
    ''' "Details". If a SqlException is thrown, the message goes only to Debug output and the caller
    ''' gets Nothing.
    ''' </summary>
    <WebMethod(Description:="To Retrieve Fabric Spec")> Public Function FabricSpecRetrieve(ByVal StrIpono As String) As XmlDocument   '   Retrieve
        Dim DSet As New DataSet("Details")
        Dim SqlDataAdap As New SqlClient.SqlDataAdapter
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sqlParam As New SqlClient.SqlParameter

        Try
            MakeConnect()
            With sqlCmd
                .Connection = Me.SqlCon
                .CommandText = "bFabSpecRetrieve"
                .CommandType = CommandType.StoredProcedure
            End With

            ' Val reads the leading number in the text: "1024" gives 1024, "12ab" gives 12 and ""
            ' gives 0.
            sqlParam = sqlCmd.Parameters.Add("@Ipono", Val(StrIpono))
            SqlDataAdap.SelectCommand = sqlCmd
            ' Fill adds one table for each result set the procedure returns.
            SqlDataAdap.Fill(DSet)
            FabricSpecRetrieve = New XmlDocument
            FabricSpecRetrieve = GetXMLDoc(DSet)
        Catch sqlexp As SqlException
            Debug.Write(sqlexp.Message)
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as FabricSpecRetrieve, but keyed by order id and using HPropFabSpecRet.
    ''' </summary>
    <WebMethod(Description:="To Retrieve Fabric Spec")> Public Function FabricPropSpecRetrieve(ByVal strOrderId As String) As XmlDocument  'Order wise Fabric Spec
        Dim DSet As New DataSet("Details")
        Dim SqlDataAdap As New SqlClient.SqlDataAdapter
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sqlParam As New SqlClient.SqlParameter

        Try
            MakeConnect()
            With sqlCmd
                .Connection = Me.SqlCon
                .CommandText = "HPropFabSpecRet"
                .CommandType = CommandType.StoredProcedure
            End With

            sqlParam = sqlCmd.Parameters.Add("@OrderId", Val(strOrderId))
            SqlDataAdap.SelectCommand = sqlCmd
            SqlDataAdap.Fill(DSet)
            FabricPropSpecRetrieve = New XmlDocument
            FabricPropSpecRetrieve = GetXMLDoc(DSet)
        Catch sqlexp As SqlException
            Debug.Write(sqlexp.Message)
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Expects text in the form "orderId,type" and returns the colours, sizes and processes for
    ''' that order as XML.
    ''' </summary>
    <WebMethod(Description:="To Get Color, Sizes, Process Assigned For OrderId")> Public Function ToGetColorSizeProcess(ByVal StrSendText As String) As XmlDocument
        Dim DSet As New DataSet("Details")
        Dim StrSplit() As String
        Dim intOrder As Long
        Dim StrType As Char
        Dim SqlDataAdap As New SqlClient.SqlDataAdapter
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sqlParam As New SqlClient.SqlParameter

        ' For example, "125,C" splits into "125" and "C". Text with no comma throws
        ' IndexOutOfRangeException before the Try block, so the caller gets the exception instead
        ' of Nothing.
        StrSplit = Split(StrSendText, ",")
        ' The conversion from string to Long is implicit; a non-numeric first part throws
        ' InvalidCastException here, outside the Try.
        intOrder = StrSplit(0)
        ' Assigning a string to a Char keeps only its first character, so "Cx" becomes 'C'.
        StrType = StrSplit(1)
        Try
            MakeConnect()
            With sqlCmd
                .Connection = Me.SqlCon
                .CommandText = "rGetColorSizeProcess"
                .CommandType = CommandType.StoredProcedure
            End With

            sqlParam = sqlCmd.Parameters.Add("@OrderId", Val(intOrder))
            sqlParam = sqlCmd.Parameters.Add("@Type", Trim(StrType))
            SqlDataAdap.SelectCommand = sqlCmd
            SqlDataAdap.Fill(DSet)
            ToGetColorSizeProcess = New XmlDocument
            ToGetColorSizeProcess = GetXMLDoc(DSet)
        Catch sqlexp As SqlException
            Debug.Write(sqlexp.Message)
        Finally
            DisposeConnect()
        End Try

    End Function
    ''' <summary>
    ''' The whole condition string goes unchanged except for Trim to rGetColorWise; this method does
    ''' not split it.
    ''' </summary>
    <WebMethod(Description:="To Get Color, Sizes")> Public Function ToGetAssortQty(ByVal StrCond As String) As XmlDocument
        Dim DSet As New DataSet("Details")
        Dim StrSplit() As String
        Dim SqlDataAdap As New SqlClient.SqlDataAdapter
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sqlParam As New SqlClient.SqlParameter

        Try
            MakeConnect()
            With sqlCmd
                .Connection = Me.SqlCon
                .CommandText = "rGetColorWise"
                .CommandType = CommandType.StoredProcedure
            End With

            ' Because the text is passed as a parameter value, the stored procedure decides how
            ' @StrCond is interpreted.
            sqlParam = sqlCmd.Parameters.Add("@StrCond", Trim(StrCond))
            SqlDataAdap.SelectCommand = sqlCmd
            SqlDataAdap.Fill(DSet)
            ToGetAssortQty = New XmlDocument
            ToGetAssortQty = GetXMLDoc(DSet)
        Catch sqlexp As SqlException
            Debug.Write(sqlexp.Message)
        Finally
            DisposeConnect()
        End Try

    End Function
    ''' <summary>
    ''' Deletes the fabric spec for one Ipo number in its own transaction. It returns the SQL error
    ''' text on failure; on success no return value is assigned.
    ''' </summary>
    <WebMethod(Description:="Deletion of Fabric Spec")> Public Function FabricSpecDel(ByVal StrIpono As Long) As String  '  Delete
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sqlParam As New SqlClient.SqlParameter
        Try
            MakeConnect()
            sqlTran = Me.SqlCon.BeginTransaction()
            sqlCmd = New SqlClient.SqlCommand
            sqlParam = New SqlClient.SqlParameter
            With sqlCmd
                .Connection = Me.SqlCon
                .CommandText = "rFabricSpecDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            sqlParam = sqlCmd.Parameters.Add("@Ipono", Val(StrIpono))
            sqlCmd.ExecuteNonQuery()
            ' Committing only after the single procedure call has succeeded means a failure leaves
            ' nothing deleted.
            sqlTran.Commit()
        Catch sqlexp As SqlException
            sqlTran.Rollback()
            FabricSpecDel = sqlexp.Message
        Finally
            sqlCmd = Nothing
            sqlParam = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Same as FabricSpecDel, but it calls rTrimSpecDel.
    ''' </summary>
    <WebMethod(Description:="Deletion of Trim Spec")> Public Function TrimSpecDel(ByVal StrIpono As Long) As String  '  Delete
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sqlParam As New SqlClient.SqlParameter
        Try
            MakeConnect()
            sqlTran = Me.SqlCon.BeginTransaction()
            sqlCmd = New SqlClient.SqlCommand
            sqlParam = New SqlClient.SqlParameter
            With sqlCmd
                .Connection = Me.SqlCon
                .CommandText = "rTrimSpecDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            sqlParam = sqlCmd.Parameters.Add("@Ipono", Val(StrIpono))
            sqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch sqlexp As SqlException
            sqlTran.Rollback()
            TrimSpecDel = sqlexp.Message
        Finally
            sqlCmd = Nothing
            sqlParam = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Replaces the fabric spec rows of one order. It first calls HPropDetSave for the order, then
    ''' calls HPropFabSpecSave once for each row of "tblFabSpec", all in one transaction. It returns
    ''' "" on success or the SQL error message.
    ''' </summary>
    <WebMethod(Description:="Saving the Fabric Details")> Public Function PropFabricSpecSave(ByVal XmlDoc As XmlDocument) As String
        Dim j As Integer
        Dim K, L As Long
        Dim DSet As DataSet = New DataSet
        Dim sqlCmd As SqlClient.SqlCommand
        Dim sqlParam As SqlClient.SqlParameter

        DSet = cnvtToDs(XmlDoc)

        Try
            MakeConnect()
            sqlTran = Me.SqlCon.BeginTransaction()
            ' The table is found by name, so the XML must produce a table called "tblFabSpec".
            With DSet.Tables("tblFabSpec")
                sqlCmd = New SqlClient.SqlCommand
                sqlParam = New SqlClient.SqlParameter
                With sqlCmd
                    .Connection = Me.SqlCon
                    .CommandText = "HPropDetSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' The order id for the leading call comes from row 0 only. If the table is empty
                ' this throws IndexOutOfRangeException, which is not a SqlException and so passes
                ' to the caller after Finally has run.
                sqlParam = sqlCmd.Parameters.Add("@OrderId", Val(.Rows(0).Item("OrderId")))
                sqlCmd.ExecuteNonQuery()
                sqlCmd.Parameters.Clear()

                ' Each row gets its own command; the order id is read per row, so rows are
                ' expected to share the order id used in row 0.
                For j = 0 To .Rows.Count - 1
                    sqlCmd = New SqlClient.SqlCommand
                    sqlParam = New SqlClient.SqlParameter
                    With sqlCmd
                        .Connection = Me.SqlCon
                        .CommandText = "HPropFabSpecSave"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With

                    sqlParam = sqlCmd.Parameters.Add("@OrderId", Val(.Rows(j).Item("OrderId")))
                    sqlParam = sqlCmd.Parameters.Add("@Description", Trim(.Rows(j).Item("Description")))
                    sqlParam = sqlCmd.Parameters.Add("@Cons", Val(.Rows(j).Item("Cons")))
                    sqlParam = sqlCmd.Parameters.Add("@Color", Trim(.Rows(j).Item("Color")))
                    sqlParam = sqlCmd.Parameters.Add("@QtyPcs", Val(.Rows(j).Item("QtyPcs")))
                    sqlParam = sqlCmd.Parameters.Add("@Estimate", Val(.Rows(j).Item("Estimate")))
                    sqlParam = sqlCmd.Parameters.Add("@VendorId", Val(.Rows(j).Item("VendorId")))
                    sqlParam = sqlCmd.Parameters.Add("@Remarks", Trim(.Rows(j).Item("Remarks")))
                    sqlParam = sqlCmd.Parameters.Add("@ProcessText", Trim(.Rows(j).Item("ProcessText")))
                    sqlParam = sqlCmd.Parameters.Add("@Process", Trim(.Rows(j).Item("Process")))
                    sqlParam = sqlCmd.Parameters.Add("@Unit", Trim(.Rows(j).Item("Unit")))
                    sqlParam = sqlCmd.Parameters.Add("@SlNo", Val(.Rows(j).Item("SlNo")))
                    sqlCmd.ExecuteNonQuery()
                Next
            End With

            ' The empty string is the success signal, which callers can tell apart from a
            ' non-empty error message.
            sqlTran.Commit()
            PropFabricSpecSave = ""
        Catch sqlexp As SqlException
            ' Rolling back here also undoes the HPropDetSave call, so a failed save leaves the
            ' earlier rows in place.
            sqlTran.Rollback()
            PropFabricSpecSave = sqlexp.Message
        Finally
            DisposeConnect()
            sqlParam = Nothing : sqlCmd = Nothing : sqlTran = Nothing
        End Try

    End Function

#End Region

End Class
