Imports System.Web.Services
Imports System.Xml
Imports System.Data.DataSet
Imports System.Data.SqlClient
Partial Public Class WovenService
    Inherits System.Web.Services.WebService
    <WebMethod(Description:="Image Retrive")> Public Function RetriveAllSampleImage(ByVal ImageId As Integer) As DataSet
        Dim SqlCmd As SqlCommand
        Dim param As New SqlParameter
        DS = New DataSet
        Dim lngRecsAffected As Long
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            param = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "RetriveSampleImage"
                .CommandType = CommandType.StoredProcedure
                ' The command joins whatever transaction the class-level sqlTran currently holds;
                ' this method neither begins nor ends one.
                .Transaction = sqlTran

            End With
            ' Val turns the Integer into a Double, so the number is sent as a floating-point
            ' value; for example 42 goes out as 42.0.
            param = SqlCmd.Parameters.Add("@SampleNo", Val(ImageId))
            SqlDataAdap = New SqlClient.SqlDataAdapter(SqlCmd)
            ' Fill opens and closes the connection itself only when it finds it closed; the rows
            ' land in the class-level DS field, one table per result set in the order the
            ' procedure returns them.
            SqlDataAdap.Fill(DS)
            Return DS
        Catch ex As Exception
            ' Throw on its own keeps the original stack trace, so the SOAP caller receives the
            ' database error as a fault rather than an empty DataSet.
            Throw
        End Try
    End Function

    <WebMethod(Description:="Image Retrive")> Public Function RetriveAllImage() As DataSet
        Dim SqlCmd As SqlCommand
        Dim param As New SqlParameter
        Dim ImageId As Integer = 0
        DS = New DataSet
        Dim lngRecsAffected As Long
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            param = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "RetriveImage"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran

            End With
            ' ImageId is 0 on every call, so Val yields 0.0 and the procedure always receives the
            ' same value.
            param = SqlCmd.Parameters.Add("@ImageId", Val(ImageId))
            SqlDataAdap = New SqlClient.SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Return DS
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves one image blob for a sample number through SampleSaveImage, outside any transaction;
    ''' the result is an empty string on success and text starting with "Error : " on failure, so
    ''' callers test the string rather than catching exceptions.
    ''' </summary>
    <WebMethod(Description:="Image Save")> Public Function SampleImageSave(ByVal ImageId As Integer, ByVal Image() As Byte) As String

        MakeConnect()
        Try
            Dim SqlComm As New SqlCommand
            With SqlComm
                .Connection = SqlCon
                .CommandText = "SampleSaveImage"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@SampleNo", ImageId)
                ' The byte array is passed on as it arrives; no length check happens here, so any
                ' size limit is set by the procedure and its column.
                .Parameters.Add("@SampleImage", Image)
                .ExecuteNonQuery()
            End With
            ' The connection is released on both the success path and the error path before
            ' returning.
            DisposeConnect()
            Return ""
        Catch ex As Exception
            DisposeConnect()
            ' The message is folded into the return value, so a database failure does not surface
            ' to the caller as a SOAP fault.
            Return "Error : " & ex.Message
        End Try
    End Function
    '+++++++++++++++ Order Sheet print Retrive Function ++++++++++++++++++
    <WebMethod(Description:="Order Sheet print")> Public Function OrderSheetReteriveForPrint(ByVal lngIpono As Long) As DataSet
        ' Loads the print data for one order number from OrderSheetPrint; this reader releases the
        ' connection after filling and also before rethrowing.
        Dim SqlCmd As SqlCommand
        Dim param As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            param = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "OrderSheetPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            ' The number goes through Val, so a Long such as 1001 is sent as the Double 1001.0.
            param = SqlCmd.Parameters.Add("Ipono", Val(lngIpono))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Return DS
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
    '+++++++++++++++++++++++++++SaveHistory++++++++++++++++++++++++
    <WebMethod()> Public Function SaveHistory(ByVal DsHistory As DataSet) As String
        ' Writes one audit entry built from the first row of the first table of DsHistory; any
        ' further rows are ignored.
        Dim SqlComm As New SqlCommand
        Dim param As New SqlParameter
        Try
            MakeConnect()
            With SqlComm
                .Connection = SqlCon
                .CommandText = "SaveHistory"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Every read uses Rows(0) of Tables(0); an empty DataSet or table throws here and
            ' comes back as an "Error: ..." string rather than a fault.
            param = SqlComm.Parameters.Add("@UserId", Val(DsHistory.Tables(0).Rows(0)("UserId")))
            param = SqlComm.Parameters.Add("@Form_Id", Val(DsHistory.Tables(0).Rows(0)("Form_Id")))
            ' Val parses leading numeric characters only, so a value such as "3x" becomes 3 and a
            ' non-numeric one becomes 0.
            param = SqlComm.Parameters.Add("@Transaction_Type", Val(DsHistory.Tables(0).Rows(0)("Transaction_Type")))
            param = SqlComm.Parameters.Add("@Transaction_Comments", Trim(DsHistory.Tables(0).Rows(0)("Transaction_Comments")))
            ' TrackChanges goes through Convert.ToString without Trim, so its surrounding
            ' whitespace reaches the procedure unchanged.
            param = SqlComm.Parameters.Add("@TrackChanges", Convert.ToString(DsHistory.Tables(0).Rows(0)("TrackChanges")))
            param = SqlComm.Parameters.Add("@reason", Trim(DsHistory.Tables(0).Rows(0)("Reason")))

            SqlComm.ExecuteNonQuery()

        Catch ex As Exception
            DisposeConnect()
            Return "Error: " & ex.Message
        End Try
        DisposeConnect()
        ' Returning the Integer 1 from a String function yields "1", the success marker; failures
        ' start with "Error: ".
        Return 1
    End Function
    <WebMethod(Description:="LC Master Save")> Public Function bLCMasterSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlComm As SqlCommand
        Dim param As New SqlParameter
        Dim strMsg As String
        ' sqlTran and DS are declared locally and hide the class-level fields of the same names,
        ' so this transaction stays private to the call.
        Dim sqlTran As SqlTransaction
        Dim DS As DataSet
        Dim lngRecsAffected As Long
        Dim lngLCMasterId As Int32
        Dim intRecCount As Int32
        Dim i As Integer
        Dim paramret As New SqlParameter
        DS = New DataSet
        ' The empty DataSet made on the previous line is replaced by whatever cnvtToDs returns.
        DS = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            ' The transaction begins before any table check, so an XML document with no tables
            ' still begins and commits, and the method returns "0".
            sqlTran = SqlCon.BeginTransaction
            If DS.Tables.Count <> 0 Then
                SqlComm = New SqlCommand
                param = New SqlParameter
                With SqlComm
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "bLCMasterSave"
                    .Transaction = sqlTran
                End With
                ' Only the first row of tblLCMaster is saved; a missing or empty table throws here
                ' and is handled by the outer Catch, which rolls back.
                Dim dtrowJobOrderHeader As DataRow = DS.Tables("tblLCMaster").Rows(0)
                param = SqlComm.Parameters.Add("@LCNo", Trim(dtrowJobOrderHeader("LCNo")))
                param = SqlComm.Parameters.Add("@LCDate", Trim(dtrowJobOrderHeader("LCDate")))
                param = SqlComm.Parameters.Add("@LCExpiryDate", Trim(dtrowJobOrderHeader("LCExpiryDate")))
                param = SqlComm.Parameters.Add("@LcValue", Val(dtrowJobOrderHeader("LcValue")))
                param = SqlComm.Parameters.Add("@FactoryId", Val(dtrowJobOrderHeader("FactoryId")))
                param = SqlComm.Parameters.Add("@BuyerId", Val(dtrowJobOrderHeader("BuyerId")))
                param = SqlComm.Parameters.Add("@LCOriginalValue", Val(dtrowJobOrderHeader("LCOriginalValue")))
                param = SqlComm.Parameters.Add("@LCAmendmentValue", Val(dtrowJobOrderHeader("LCAmendmentValue")))
                param = SqlComm.Parameters.Add("@OpType", Trim(dtrowJobOrderHeader("OpType")))
                ' Added last so that param ends up referring to this parameter; the next two lines
                ' make it an InputOutput Int so the procedure can write back the key.
                param = SqlComm.Parameters.Add("@LcMasterId", Val(dtrowJobOrderHeader("LcMasterId")))
                param.Direction = ParameterDirection.InputOutput
                param.SqlDbType = SqlDbType.Int
                SqlComm.ExecuteNonQuery()


                ' DataRow column lookups are case-insensitive when no two columns differ only by
                ' case, so "Optype" finds OpType; only the value New takes the key from the
                ' procedure. Example: New with the procedure returning 57 yields "57"; Edit with
                ' LcMasterId "12" yields "12".
                If Trim(dtrowJobOrderHeader("Optype")) = "New" Then
                    lngLCMasterId = param.Value
                Else
                    lngLCMasterId = Val(dtrowJobOrderHeader("LcMasterId"))
                End If
                Try
                    ' DataSet.Tables returns Nothing for an unknown name, so this test skips the
                    ' amendment loop when the XML had no detail table.
                    If DS.Tables("TblLCMasterAmendmentDetail") IsNot Nothing Then
                        If DS.Tables("TblLCMasterAmendmentDetail").Rows.Count <> 0 Then


                            Dim drDetail As DataTable = DS.Tables("TblLCMasterAmendmentDetail")
                            ' Each amendment row gets a fresh command on the same connection and
                            ' transaction, so a failure on any row also rolls back the header.
                            For intRecCount = 0 To drDetail.Rows.Count - 1
                                SqlComm = New SqlCommand()
                                param = New SqlParameter()
                                With SqlComm
                                    .Connection = SqlCon
                                    .CommandText = "LCAmendmentDetailSave"
                                    .CommandType = System.Data.CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                ' Every detail row is tied to the key resolved above, not to any
                                ' LcMasterId carried in the detail table.
                                param = SqlComm.Parameters.Add("@LcMasterId", Val(lngLCMasterId))
                                param = SqlComm.Parameters.Add("@LcAmendmentDetailId", Val(drDetail.Rows(intRecCount).Item("LcAmendmentDetailId")))
                                param = SqlComm.Parameters.Add("@LCAmendmentDate", Trim(drDetail.Rows(intRecCount).Item("LCAmendmentDate")))
                                param = SqlComm.Parameters.Add("@LCAmendmentValue", Val(drDetail.Rows(intRecCount).Item("LCAmendmentValue")))
                                param = SqlComm.Parameters.Add("@Remarks", Trim(drDetail.Rows(intRecCount).Item("Remarks")))
                                param = SqlComm.Parameters.Add("@OpType", Trim(drDetail.Rows(intRecCount).Item("Optype")))
                                SqlComm.ExecuteNonQuery()

                            Next
                        Else
                            ' Exit Try leaves only the inner Try block; execution continues to the
                            ' commit, so a header with no amendment rows is still saved.
                            Exit Try
                        End If
                    End If
                Catch ex As System.NullReferenceException

                End Try
            End If
            ' Reached after the header and every detail row succeed, or after the inner Catch
            ' swallows a NullReferenceException.
            sqlTran.Commit()
            ' Assigning the Int32 to a String gives its decimal text, e.g. 57 becomes "57".
            strMsg = lngLCMasterId
            Return strMsg
        Catch ex As Exception
            ' The Nothing check covers a failure in MakeConnect or BeginTransaction, before
            ' sqlTran has been set.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            strMsg = ex.Message
            Return strMsg
        Finally
            ' Runs after the return value has been computed, so clearing the locals does not
            ' change what the caller receives.
            DisposeConnect()
            sqlTran = Nothing
            SqlComm = Nothing
            param = Nothing
            DS = Nothing

        End Try

    End Function
    ''' <summary>
    ''' Deletes one LC master through LCMasterDelete inside a transaction held in the class-level
    ''' sqlTran field; success returns an empty string, and a SqlException returns its message after
    ''' rollback.
    ''' </summary>
    <WebMethod(Description:="LC Master Delete")> Public Function LCMasterDelete(ByVal intLCMasterId As Long) As String
        Dim SqlComm As SqlCommand
        Dim param As New SqlParameter
        Dim lngRecsAffected As Integer
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            SqlComm = New SqlCommand
            param = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "LCMasterDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' The Long id is sent through Val, so 12 goes out as the Double 12.0.
            param = SqlComm.Parameters.Add("@LcMasterId", Val(intLCMasterId))
            SqlDataAdap = New SqlClient.SqlDataAdapter(SqlComm)
            SqlComm.ExecuteNonQuery()
            sqlTran.Commit()
            Return ""
        Catch ex As SqlException
            ' Only SqlException is caught; any other exception type leaves the method after the
            ' Finally block has released the connection.
            sqlTran.Rollback()
            Return ex.Message
        Finally
            param = Nothing
            sqlTran = Nothing
            param = Nothing
            ' DisposeConnect runs on every path, including after a successful commit.
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Saves one post-shipment record from row 0 of TblPostShipment through PostShipmentSave in a
    ''' single transaction; each column is trimmed and sent as text, leaving any type conversion to
    ''' the procedure.
    ''' </summary>
    <WebMethod(Description:=" POST SHIPMENT SAVE")> _
    Public Function PostShipmentSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlComm As SqlCommand
        Dim param As New SqlParameter
        Dim DS As DataSet
        Dim sqlTran As SqlTransaction
        Dim lngRecsAffected As Int32
        Dim lngLCNo As Long
        Dim mintResValue As Int32
        Dim paramret As New SqlParameter
        DS = New DataSet
        DS = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If DS.Tables.Count <> 0 Then
                SqlComm = New SqlCommand
                param = New SqlParameter
                With SqlComm
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "PostShipmentSave"
                    .Transaction = sqlTran
                End With
                ' Only the first row is used; a missing table or row throws and is answered by the
                ' outer Catch with a rollback and the exception message.
                Dim dtrowJobOrderHeader As DataRow = DS.Tables("TblPostShipment").Rows(0)
                ' SqlClient binds stored-procedure parameters by name, so the order in which they
                ' are added here does not matter.
                param = SqlComm.Parameters.Add("@InvoiceId", Trim(dtrowJobOrderHeader("InvoiceId")))
                param = SqlComm.Parameters.Add("@FBP_NO", Trim(dtrowJobOrderHeader("FBP_NO")))
                param = SqlComm.Parameters.Add("@Gsp_Courier", Trim(dtrowJobOrderHeader("Gsp_Courier")))
                param = SqlComm.Parameters.Add("@ETD", Trim(dtrowJobOrderHeader("ETD")))
                param = SqlComm.Parameters.Add("@ETA", Trim(dtrowJobOrderHeader("ETA")))
                param = SqlComm.Parameters.Add("@DocToBuyerStatus", Trim(dtrowJobOrderHeader("DocToBuyerStatus")))
                param = SqlComm.Parameters.Add("@DocToBuyerDate", Trim(dtrowJobOrderHeader("DocToBuyerDate")))
                param = SqlComm.Parameters.Add("@FactoryInvtoUKStatus", Trim(dtrowJobOrderHeader("FactoryInvtoUKStatus")))
                param = SqlComm.Parameters.Add("@FactoryInvtoUKDate", Trim(dtrowJobOrderHeader("FactoryInvtoUKDate")))
                param = SqlComm.Parameters.Add("@BLNo_AWBNo", Trim(dtrowJobOrderHeader("BLNo_AWBNo")))
                param = SqlComm.Parameters.Add("@BLNo_AWBNoDate", Trim(dtrowJobOrderHeader("BLNo_AWBNoDate")))
                param = SqlComm.Parameters.Add("@Vessel_Flight_Name", Trim(dtrowJobOrderHeader("Vessel_Flight_Name")))
                param = SqlComm.Parameters.Add("@MAWB_No", Trim(dtrowJobOrderHeader("MAWB_No")))
                param = SqlComm.Parameters.Add("@MAWB_Date", Trim(dtrowJobOrderHeader("MAWB_Date")))
                param = SqlComm.Parameters.Add("@HAWB_No", Trim(dtrowJobOrderHeader("HAWB_No")))
                param = SqlComm.Parameters.Add("@HAWB_Date", Trim(dtrowJobOrderHeader("HAWB_Date")))
                param = SqlComm.Parameters.Add("@ShipMode_Sea_Id", Trim(dtrowJobOrderHeader("ShipMode_Sea_Id")))
                param = SqlComm.Parameters.Add("@ShipMode_Air_Fob_Id", Trim(dtrowJobOrderHeader("ShipMode_Air_Fob_Id")))
                param = SqlComm.Parameters.Add("@ShipMode_Air_Prepaid_Id", Trim(dtrowJobOrderHeader("ShipMode_Air_Prepaid_Id")))
                param = SqlComm.Parameters.Add("@Sea_Freight_Value", Trim(dtrowJobOrderHeader("Sea_Freight_Value")))
                param = SqlComm.Parameters.Add("@Commission_Value", Trim(dtrowJobOrderHeader("Commission_Value")))
                param = SqlComm.Parameters.Add("@Delivery_Cost ", Trim(dtrowJobOrderHeader("Delivery_Cost")))
                param = SqlComm.Parameters.Add("@Realiz_Value", Trim(dtrowJobOrderHeader("Realiz_Value")))
                param = SqlComm.Parameters.Add("@Realiz_Date", Trim(dtrowJobOrderHeader("Realiz_Date")))
                param = SqlComm.Parameters.Add("@Exp_No", Trim(dtrowJobOrderHeader("Exp_No")))
                param = SqlComm.Parameters.Add("@Exp_Date", Trim(dtrowJobOrderHeader("Exp_Date")))
                param = SqlComm.Parameters.Add("@Report_To_Bank_Month ", Trim(dtrowJobOrderHeader("Report_To_Bank_Month")))
                param = SqlComm.Parameters.Add("@Remarks", Trim(dtrowJobOrderHeader("Remarks")))
                param = SqlComm.Parameters.Add("@SeaFreight", Trim(dtrowJobOrderHeader("SeaFreight")))
                param = SqlComm.Parameters.Add("@ETDLocation", Trim(dtrowJobOrderHeader("ETDLocation")))
                param = SqlComm.Parameters.Add("@ETALocation", Trim(dtrowJobOrderHeader("ETALocation")))
                param = SqlComm.Parameters.Add("@ETDMLocation ", Trim(dtrowJobOrderHeader("ETDMLocation")))
                param = SqlComm.Parameters.Add("@ETAMLocation", Trim(dtrowJobOrderHeader("ETAMLocation")))
                param = SqlComm.Parameters.Add("@ETAM", Trim(dtrowJobOrderHeader("ETAM")))
                param = SqlComm.Parameters.Add("@ETDM", Trim(dtrowJobOrderHeader("ETDM")))
                param = SqlComm.Parameters.Add("@Air_Flight_Detail", Trim(dtrowJobOrderHeader("Air_Flight_Detail")))
                param = SqlComm.Parameters.Add("@ETDFLocation", Trim(dtrowJobOrderHeader("ETDFLocation")))
                param = SqlComm.Parameters.Add("@ETAFLocation", Trim(dtrowJobOrderHeader("ETAFLocation")))
                param = SqlComm.Parameters.Add("@ETDF", Trim(dtrowJobOrderHeader("ETDF")))
                param = SqlComm.Parameters.Add("@ETAF", Trim(dtrowJobOrderHeader("ETAF")))
                param = SqlComm.Parameters.Add("@Air_MFlight_Detail", Trim(dtrowJobOrderHeader("Air_MFlight_Detail")))
                param = SqlComm.Parameters.Add("@ETDFMLocation", Trim(dtrowJobOrderHeader("ETDFMLocation")))
                param = SqlComm.Parameters.Add("@ETAFMLocation", Trim(dtrowJobOrderHeader("ETAFMLocation")))
                param = SqlComm.Parameters.Add("@ETDFM", Trim(dtrowJobOrderHeader("ETDFM")))
                param = SqlComm.Parameters.Add("@ETAFM", Trim(dtrowJobOrderHeader("ETAFM")))
                param = SqlComm.Parameters.Add("@ContainerNo", Trim(dtrowJobOrderHeader("ContainerNo")))
                param = SqlComm.Parameters.Add("@ContainerMode ", Trim(dtrowJobOrderHeader("ContainerMode")))
                param = SqlComm.Parameters.Add("@ContainerSeal", Trim(dtrowJobOrderHeader("ContainerSeal")))
                param = SqlComm.Parameters.Add("@ContainerGrossWt", Trim(dtrowJobOrderHeader("ContainerGrossWt")))
                param = SqlComm.Parameters.Add("@ContainerTotalCBM", Trim(dtrowJobOrderHeader("ContainerTotalCBM")))
                param = SqlComm.Parameters.Add("@ContainerIncoTerm", Trim(dtrowJobOrderHeader("ContainerIncoTerm")))
                param = SqlComm.Parameters.Add("@ContainerDest ", Trim(dtrowJobOrderHeader("ContainerDest")))
                param = SqlComm.Parameters.Add("@ForwarderId", Trim(dtrowJobOrderHeader("ForwarderId")))
                param = SqlComm.Parameters.Add("@MotherVesselName", Trim(dtrowJobOrderHeader("MotherVesselName")))
                param = SqlComm.Parameters.Add("@CreatedBy", Trim(dtrowJobOrderHeader("CreatedBy")))
                param = SqlComm.Parameters.Add("@CreatedDate", Trim(dtrowJobOrderHeader("CreatedDate")))
                param = SqlComm.Parameters.Add("@ModifiedBy ", Trim(dtrowJobOrderHeader("ModifiedBy")))
                param = SqlComm.Parameters.Add("@ModifiedDate", Trim(dtrowJobOrderHeader("ModifiedDate")))
                param = SqlComm.Parameters.Add("@OpType", Trim(dtrowJobOrderHeader("OpType")))

                ' One call writes the whole record, and no output parameter is read back
                ' afterwards.
                SqlComm.ExecuteNonQuery()
            End If
            sqlTran.Commit()
            ' mintResValue keeps its default of 0 in this method, so a successful save returns
            ' "0"; failures return the exception message.
            Return mintResValue
        Catch ex As Exception
            sqlTran.Rollback()
            Return ex.Message
        Finally
            ' Runs on every path after the return value has been computed.
            DisposeConnect()
            sqlTran = Nothing
            SqlComm = Nothing
            param = Nothing
            DS = Nothing
        End Try
    End Function

End Class
