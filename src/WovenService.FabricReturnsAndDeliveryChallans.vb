Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Diagnostics

Partial Class WovenService
    Inherits System.Web.Services.WebService



    <WebMethod(Description:="Delivery Challan In Save")> Public Function SaveDcIn(ByVal XmlDoc As Xml.XmlDocument) As String
        Dim cmd As SqlCommand
        Dim ReturnValue As Long
        Dim UpdValue As Long
        Dim p1 As New SqlParameter
        Dim ds1 As New DataSet
        Dim rstval As String
        Dim prmDcInNo As SqlParameter
        Dim prmSDcInNo As SqlParameter

        ' VNO holds the header's DcOutNo and is sent again as @DcOutNo on every detail row, so
        ' each inward line carries the outward challan number from the header.
        Dim VNO As Long

        ds1 = RetDataSet(XmlDoc)


        ' The transaction begins before the Try, so a failure in MakeConnect or BeginTransaction
        ' reaches the caller directly, and neither the rollback nor DisposeConnect runs for it.
        MakeConnect()
        Dim tran As SqlTransaction = SqlCon.BeginTransaction()
        'Save Header Part
        Try
            If ds1.Tables.Count <> 0 Then
                cmd = New SqlCommand
                p1 = New SqlParameter
                With cmd
                    .Connection = SqlCon
                    .CommandText = "SSaveDcInhdr"
                    .Transaction = tran
                    .CommandType = CommandType.StoredProcedure
                End With
                With ds1.Tables("tblDcInHdr").Rows(0)
                    ' Val turns blank or non-numeric text into 0, so a missing number is sent as
                    ' 0. CType to String on a DBNull column raises InvalidCastException, which the
                    ' Catch below does not handle, so it reaches the caller after Finally.
                    VNO = Val(.Item("DcOutNo"))
                    cmd.Parameters.Add("@Finyear", Val(.Item("Finyear")))
                    cmd.Parameters.Add("@VehNo", Trim(CType(.Item("VehicleNo"), String)))
                    cmd.Parameters.Add("@DcOutNo", VNO)
                    cmd.Parameters.Add("@DcInDt", Trim(CType(.Item("DcInDt"), String)))
                    cmd.Parameters.Add("@Remarks", Trim(CType(.Item("Remarks"), String)))
                    cmd.Parameters.Add("@WoNo", Trim(CType(.Item("WoNo"), String)))
                    cmd.Parameters.Add("@WoDt", Trim(CType(.Item("WoDt"), String)))
                    cmd.Parameters.Add("@VendorId", Val(.Item("VendorId")))
                    cmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                    cmd.Parameters.Add("@UserId", Trim(CType(.Item("UserId"), String)))
                    cmd.Parameters.Add("@Cancelled", Trim(CType(.Item("Cancelled"), String)))
                    cmd.Parameters.Add("@SupDcNo", Trim(CType(.Item("SupDcNo"), String)))
                    cmd.Parameters.Add("@SupDcDt", Trim(CType(.Item("SupDcDt"), String)))
                    cmd.Parameters.Add("@Closed", Trim(CType(.Item("Closed"), String)))
                    cmd.Parameters.Add("@Type", Trim(CType(.Item("Type"), String)))
                    cmd.Parameters.Add("@CurrUnit", Val(.Item("Currunit")))
                    cmd.Parameters.Add("@Ctype", Trim(CType(.Item("CType"), String)))
                    p1 = cmd.Parameters.Add("@OpType", Trim(CType(.Item("OpType"), String)))
                    p1 = cmd.Parameters.Add("@Secid", Val(.Item("Secid")))
                    p1 = cmd.Parameters.Add("@SecApp", Trim(CType(.Item("SecApp"), String)))
                    p1 = cmd.Parameters.Add("@SecComents", Trim(CType(.Item("SecComents"), String)))
                    p1 = cmd.Parameters.Add("@VehPer", Trim(CType(.Item("VehPer"), String)))
                    p1 = cmd.Parameters.Add("@Person", Trim(CType(.Item("Person"), String)))
                    p1 = cmd.Parameters.Add("@Department", Trim(CType(.Item("Department"), String)))
                    p1 = cmd.Parameters.Add("@Ret", Trim(CType(.Item("Ret"), String)))
                    p1 = cmd.Parameters.Add("@Procdesc", Trim(CType(.Item("Procdesc"), String)))
                    ' rstval keeps the untrimmed OpType, and every detail row sends it to
                    ' SSaveDcindtl, so the detail procedure sees the same operation as the header.
                    rstval = .Item("OpType")
                    ' Both numbers are sent as InputOutput Int parameters. On "New", the values
                    ' the procedure writes back become the challan number for the details and the
                    ' method's return value. For example, if SSaveDcInhdr sets @DcInNo to 57 and
                    ' @SDcInNo to 12, every detail row is saved under 57 and the caller receives
                    ' "12".
                    prmDcInNo = cmd.Parameters.Add("@DcInNo", Val(.Item("DcInNo")))
                    prmDcInNo.Direction = ParameterDirection.InputOutput
                    prmDcInNo.SqlDbType = SqlDbType.Int
                    prmSDcInNo = cmd.Parameters.Add("@SDcInNo", Val(.Item("SDcInNo")))
                    prmSDcInNo.Direction = ParameterDirection.InputOutput
                    prmSDcInNo.SqlDbType = SqlDbType.Int

                    cmd.ExecuteNonQuery()
                    ' Any OpType that is not exactly "New" after trimming takes the edit path for
                    ' an existing challan.
                    If Trim(.Item("OpType")) = "New" Then
                        ReturnValue = prmDcInNo.Value
                        UpdValue = prmSDcInNo.Value
                    Else
                        ' Edit path: the incoming DcInNo stays the key. SUpdateDcIndtl runs with
                        ' type 1 and then sDcDelInDtl runs for that number, both before the detail
                        ' loop sends each row of tblDcInDtl again. All of these calls share tran,
                        ' so a SqlException in any of them rolls back the rest.
                        ReturnValue = Val(.Item("DcInNo"))
                        'Here Comes the Updation of Header.
                        cmd = New SqlCommand
                        p1 = New SqlParameter
                        With cmd
                            .Connection = SqlCon
                            .CommandText = "SUpdateDcIndtl"
                            .Transaction = tran
                            .CommandType = CommandType.StoredProcedure
                        End With

                        With ds1.Tables("tblDcInHdr").Rows(0)

                            cmd.Parameters.Add("@DcInNo", ReturnValue)
                            cmd.Parameters.Add("@Type", 1)
                            cmd.ExecuteNonQuery()
                        End With

                        cmd = New SqlCommand
                        p1 = New SqlParameter
                        With cmd
                            .Connection = SqlCon
                            .CommandText = "sDcDelInDtl"
                            .Transaction = tran
                            .CommandType = CommandType.StoredProcedure

                        End With

                        cmd.Parameters.Add("@DcInNo", ReturnValue)
                        cmd.ExecuteNonQuery()
                    End If
                End With

                ' Details are read only when the DataSet holds more than one table, and the detail
                ' table is found by name, not by position.
                If ds1.Tables.Count > 1 Then
                    With ds1.Tables("tblDcInDtl")
                        Dim k As Integer
                        ' Makes one SSaveDcindtl call per detail row, in row order. An empty
                        ' detail table saves no lines, but the type 2 update below still runs.
                        For k = 0 To .Rows.Count - 1
                            cmd = New SqlCommand
                            p1 = New SqlParameter
                            cmd.Connection = SqlCon
                            cmd.CommandText = "SSaveDcindtl"
                            cmd.Transaction = tran
                            cmd.CommandType = CommandType.StoredProcedure


                            p1 = cmd.Parameters.Add("@DcOutNo", VNO)
                            p1 = cmd.Parameters.Add("@DcInNo", ReturnValue)
                            ' Serial numbers go through Val, so blank ones become 0. Rate is sent
                            ' as trimmed text and the procedure does the conversion.
                            p1 = cmd.Parameters.Add("@OutSno", Val(.Rows(k).Item("OutSno")))
                            p1 = cmd.Parameters.Add("@InSno", Val(.Rows(k).Item("InSno")))
                            p1 = cmd.Parameters.Add("@ItemType", Trim(CType(.Rows(k).Item("ItemType"), String)))
                            p1 = cmd.Parameters.Add("@ItemDesc", Trim(CType(.Rows(k).Item("ItemDesc"), String)))
                            p1 = cmd.Parameters.Add("@nQty", Val(.Rows(k).Item("nQty")))
                            p1 = cmd.Parameters.Add("@Unit", Trim(CType(.Rows(k).Item("Unit"), String)))
                            p1 = cmd.Parameters.Add("@OpType", rstval)
                            p1 = cmd.Parameters.Add("@Rate", Trim(CType(.Rows(k).Item("Rate"), String)))

                            cmd.ExecuteNonQuery()
                        Next
                    End With
                End If
                ''Updating header and details
            End If
            ' Runs for both new and edited challans, after all details are saved. For an edit it
            ' is the type 2 counterpart of the type 1 call made before the lines were sent. Its
            ' Transaction is assigned inside the With block below, before execution, so it runs in
            ' the same transaction.
            cmd = New SqlCommand
            p1 = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "SUpdateDcIndtl"
                .CommandType = CommandType.StoredProcedure
            End With

            With ds1.Tables("tblDcInHdr").Rows(0)
                cmd.Transaction = tran
                cmd.Parameters.Add("@DcInNo", ReturnValue)
                cmd.Parameters.Add("@Type", 2)
                cmd.ExecuteNonQuery()

            End With
            ' Nothing is committed until every step has run, so a SqlException at any point leaves
            ' the database as it was before the call.
            tran.Commit()
            Return UpdValue.ToString
        Catch SqlExcep As SqlException
            ' The Connection check skips the rollback when the transaction has already finished,
            ' since a completed SqlTransaction has no connection. The caller gets only "Error",
            ' not the SQL message.
            If tran.Connection IsNot Nothing Then tran.Rollback()
            Return "Error"
        Finally
            ' DisposeConnect runs on success, on the handled SqlException, and on any other
            ' exception raised inside the Try.
            DisposeConnect()
        End Try
    End Function


#Region "CANCEL OUT DC"

    ''' <summary>
    ''' Cancels an outward challan with one rDcOutDel call and no explicit transaction. On failure
    ''' it returns the SQL error message. On success no Return is reached, so the caller gets
    ''' Nothing and must read Nothing as success.
    ''' </summary>
    <WebMethod(Description:="Delivery Challan Out Delete")> Public Function DeleteDcOut(ByVal DcOutNo As Long, ByVal Remarks As String, ByVal insno As Integer) As String
        'Cancelling Dc Out details through Stored Procedure
        Dim cmd As SqlCommand
        Dim prmCancel As New SqlParameter

        MakeConnect()
        Try
            Try

                cmd = New SqlCommand
                prmCancel = New SqlParameter
                With cmd
                    .Connection = SqlCon
                    .CommandText = "rDcOutDel"
                    .CommandType = CommandType.StoredProcedure
                End With

                ' Val turns the Long into a Double before it is sent; insno is passed unchanged.
                prmCancel = cmd.Parameters.Add("@DcoutNo", Val(DcOutNo))
                prmCancel = cmd.Parameters.Add("@Remarks", Remarks)
                prmCancel = cmd.Parameters.Add("@insno", (insno))
                SqlDataAdap = New SqlDataAdapter(cmd)
                cmd.ExecuteNonQuery()
            Catch SqlExcep As SqlException
                Return SqlExcep.Message
            End Try

        Finally
            DisposeConnect()
        End Try
    End Function


    ''' <summary>
    ''' Cancels an inward challan by running SUpdateDcIndtl with type 1 and then SDcInDel, without a
    ''' shared transaction, so each call stands on its own. If SDcInDel fails, the type 1 update has
    ''' already run and the SQL message is returned. On success the method returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Delivery Challan In Delete")> Public Function DeleteDcIN(ByVal DcInNo As Long, ByVal Remarks As String) As String
        'Cancelling Dc In details through Stored Procedure
        Dim cmd As SqlCommand
        Dim prmCancel As New SqlParameter

        MakeConnect()
        Try
            Try
                cmd = New SqlCommand
                prmCancel = New SqlParameter
                With cmd
                    .Connection = SqlCon
                    .CommandText = "SUpdateDcIndtl"
                    .CommandType = CommandType.StoredProcedure

                End With

                ' SaveDcIn makes this same type 1 call before it saves an edited challan's lines
                ' again.
                cmd.Parameters.Add("@DcInNo", Val(DcInNo))
                cmd.Parameters.Add("@Type", 1)
                cmd.ExecuteNonQuery()

                cmd = New SqlCommand
                prmCancel = New SqlParameter
                With cmd
                    .Connection = SqlCon
                    .CommandText = "SDcInDel"
                    .CommandType = CommandType.StoredProcedure
                End With

                prmCancel = cmd.Parameters.Add("@DcInNo", Val(DcInNo))
                prmCancel = cmd.Parameters.Add("@Remarks", Remarks)
                SqlDataAdap = New SqlDataAdapter(cmd)
                cmd.ExecuteNonQuery()


            Catch SqlExcep As SqlException
                Return SqlExcep.Message
            End Try

        Finally
            DisposeConnect()
        End Try
    End Function


    ''' <summary>
    ''' Fills a DataSet named "Details" from rDcOutRet and returns it as XML through GetXMLDoc. On a
    ''' SqlException the message goes only to debug output and the caller gets Nothing. Any other
    ''' exception reaches the caller after Finally.
    ''' </summary>
    <WebMethod(Description:="Delivery Challan Out Retrieve")> Public Function RetDcOut(ByVal DcOutNo As Long, ByVal cond As String) As Xml.XmlDocument

        Dim dsRet As New DataSet("Details")
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim p1 As New SqlParameter


        Try
            ' MakeConnect sits inside the Try here, unlike in the save methods, so a SqlException
            ' while connecting also ends in the Nothing return.
            MakeConnect()
            With cmd
                .Connection = SqlCon
                .CommandText = "rDcOutRet"
                .CommandType = CommandType.StoredProcedure
            End With

            p1 = cmd.Parameters.Add("@DcOutNo", Val(DcOutNo))
            ' cond is sent as given, untrimmed, while RetDcOutToIN trims its @RetType.
            p1 = cmd.Parameters.Add("@Cond", cond)
            da.SelectCommand = cmd
            ' Fill adds one DataTable to dsRet for each result set the procedure returns.
            da.Fill(dsRet)
            Dim XmlDoc As New Xml.XmlDocument
            XmlDoc = GetXMLDoc(dsRet)
            Return XmlDoc


        Catch sqlExcep As SqlException
            Debug.Write(sqlExcep.Message)
        Finally
            DisposeConnect()
        End Try
        Return Nothing
    End Function

#End Region

#Region " DC IN "

    ''' <summary>
    ''' Follows the RetDcOut pattern, keyed only on the inward challan number, with the same Nothing
    ''' return on a SqlException.
    ''' </summary>
    <WebMethod(Description:="Delivery Challan IN Retrieve")> Public Function RetDcIn(ByVal DcInNo As Long) As Xml.XmlDocument


        Dim dsRet As New DataSet("Details")
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim p1 As New SqlParameter


        Try
            MakeConnect()

            With cmd
                .Connection = SqlCon
                .CommandText = "SDcInRet"
                .CommandType = CommandType.StoredProcedure
            End With

            p1 = cmd.Parameters.Add("@DcInNo", Val(DcInNo))
            da.SelectCommand = cmd
            da.Fill(dsRet)
            Dim XmlDoc As New Xml.XmlDocument
            XmlDoc = GetXMLDoc(dsRet)
            Return XmlDoc
        Catch sqlExcep As SqlException
            Debug.Write(sqlExcep.Message)
        Finally
            DisposeConnect()
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Follows the same pattern again, calling sReturnDcOutdtl with the outward challan number and
    ''' the trimmed return type.
    ''' </summary>
    <WebMethod(Description:="Delivery Challan Out IN Retrieve")> Public Function RetDcOutToIN(ByVal DcOutNo As Long, ByVal StrRetType As String) As Xml.XmlDocument


        Dim dsRet As New DataSet("Details")
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim p1 As New SqlParameter


        Try
            MakeConnect()

            With cmd
                .Connection = SqlCon
                .CommandText = "sReturnDcOutdtl"
                .CommandType = CommandType.StoredProcedure
            End With

            p1 = cmd.Parameters.Add("@DcOutNo", Val(DcOutNo))
            p1 = cmd.Parameters.Add("@RetType", Trim(StrRetType))
            da.SelectCommand = cmd
            da.Fill(dsRet)
            Dim XmlDoc As New Xml.XmlDocument
            XmlDoc = GetXMLDoc(dsRet)
            Return XmlDoc
        Catch sqlExcep As SqlException
            Debug.Write(sqlExcep.Message)
        Finally
            DisposeConnect()
        End Try
        Return Nothing
    End Function

#End Region

#Region "OtherPurPrint"
    ''' <summary>
    ''' Fills the shared DS field, not a local DataSet, so each call replaces whatever an earlier
    ''' call on this instance left there. Every exception is rethrown, so unlike the retrieve
    ''' methods above this one never returns Nothing on a database error. Finally still closes the
    ''' connection first.
    ''' </summary>
    <WebMethod(Description:="Other Purchase Print")> _
   Public Function OthPurPrint(ByVal lngPoNo As Integer) As XmlDocument

        Dim cmd As SqlCommand
        Dim lngRecords As Integer
        Dim Prm As New SqlParameter
        DS = New DataSet("Details")
        MakeConnect()

        Try

            cmd = New SqlCommand
            Prm = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "kOthPurPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val on an Integer yields a Double, so @PONO is sent as a floating value and the
            ' procedure converts it.
            Prm = cmd.Parameters.Add("@PONO", Val(lngPoNo))

            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New Xml.XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region

#Region " FABRIC RETURN NEW"
    <WebMethod(Description:="Fabric Return New")> Public Function FabReturnNew(ByVal lngGRNO As Integer, ByVal type As String) As Xml.XmlDocument

        Dim cmd As SqlCommand
        Dim lngRecords As Integer
        Dim Prm As New SqlParameter
        DS = New DataSet("Details")
        MakeConnect()

        Try

            cmd = New SqlCommand
            Prm = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "kfabReturnNew"
                .CommandType = CommandType.StoredProcedure
            End With
            ' A blank or spaced type reaches the procedure as an empty string after Trim.
            Prm = cmd.Parameters.Add("@RecNo", Val(lngGRNO))
            Prm = cmd.Parameters.Add("@Type", Trim(type))

            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New Xml.XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Fabric Return New")> Public Function MultiFabReturnNew(ByVal lngGRNO As Integer, ByVal type As String) As Xml.XmlDocument

        Dim cmd As SqlCommand
        Dim lngRecords As Integer
        Dim Prm As New SqlParameter
        DS = New DataSet("Details")
        MakeConnect()

        Try

            cmd = New SqlCommand
            Prm = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "kMultifabReturnNew"
                .CommandType = CommandType.StoredProcedure
            End With
            Prm = cmd.Parameters.Add("@RecNo", Val(lngGRNO))
            Prm = cmd.Parameters.Add("@Type", Trim(type))

            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New Xml.XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
    <WebMethod(Description:="Fabric Return Edit")> Public Function FabReturnEdit(ByVal lngRetNo As Integer, ByVal type As String) As Xml.XmlDocument

        Dim cmd As SqlCommand
        Dim lngRecords As Integer
        Dim Prm As New SqlParameter
        DS = New DataSet("Details")
        MakeConnect()

        Try

            cmd = New SqlCommand
            Prm = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "kfabReturnEdit"
                .CommandType = CommandType.StoredProcedure
            End With
            Prm = cmd.Parameters.Add("@RetNo", Val(lngRetNo))
            Prm = cmd.Parameters.Add("@Type", Trim(type))

            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New Xml.XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Multi Fabric Return Edit")> Public Function MultiFabReturnEdit(ByVal lngRetNo As Integer, ByVal type As String) As Xml.XmlDocument

        Dim cmd As SqlCommand
        Dim lngRecords As Integer
        Dim Prm As New SqlParameter
        DS = New DataSet("Details")
        MakeConnect()

        Try

            cmd = New SqlCommand
            Prm = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "kMultifabReturnEdit"
                .CommandType = CommandType.StoredProcedure
            End With
            Prm = cmd.Parameters.Add("@RetNo", Val(lngRetNo))
            Prm = cmd.Parameters.Add("@Type", Trim(type))

            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New Xml.XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region

End Class
