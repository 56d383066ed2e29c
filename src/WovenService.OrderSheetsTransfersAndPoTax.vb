#Region " Imports "

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Data.SqlClient

#End Region

Partial Public Class WovenService
    Inherits System.Web.Services.WebService
#Region " Webservice Files Declarations "
#End Region

#Region " Order Sheet Details "

    <WebMethod(Description:="Order Sheet")> _
      Public Function OrderSheet(ByVal lngOrderID As Long) As XmlDocument
        ' The DataSet is named "Details", unlike the unnamed DataSets the methods further down
        ' fill.
        Dim DTS As New DataSet("Details")
        Dim SqlDataAdapter As New SqlDataAdapter
        Dim SqlCommand As New SqlCommand
        Dim SqlParameter As New SqlParameter
        Try
            ' MakeConnect has to run before SqlCon is given to the command. DisposeConnect in the
            ' Finally block runs on success and on failure alike.
            MakeConnect()
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "KOrderSheet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val turns the Long into a Double, so the parameter's type is inferred from a Double
            ' value. For example, an order id of 1042 is sent as 1042.0.
            SqlParameter = SqlCommand.Parameters.Add("@OrderID", Val(lngOrderID))
            SqlDataAdapter.SelectCommand = SqlCommand
            ' Fill adds one table for each result set the procedure returns, so the XML carries
            ' all of them in the order they arrive.
            SqlDataAdapter.Fill(DTS)
            OrderSheet = New XmlDocument
            ' The document built by GetXMLDoc replaces the empty one assigned just above, and it
            ' is what the caller receives.
            OrderSheet = GetXMLDoc(DTS)
        Catch SqlExcep As SqlException
            Debug.Write(SqlExcep.Message)
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as OrderSheet and differs only in calling KOrderSheetCntry. Both
    ''' methods carry the same WebMethod description, so callers tell them apart by method name.
    ''' </summary>
    <WebMethod(Description:="Order Sheet")> _
 Public Function OrderSheetCntry(ByVal lngOrderID As Long) As XmlDocument
        Dim DTS As New DataSet("Details")
        Dim SqlDataAdapter As New SqlDataAdapter
        Dim SqlCommand As New SqlCommand
        Dim SqlParameter As New SqlParameter
        Try
            MakeConnect()
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "KOrderSheetCntry"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParameter = SqlCommand.Parameters.Add("@OrderID", Val(lngOrderID))
            SqlDataAdapter.SelectCommand = SqlCommand
            SqlDataAdapter.Fill(DTS)
            OrderSheetCntry = New XmlDocument
            OrderSheetCntry = GetXMLDoc(DTS)
        Catch SqlExcep As SqlException
            Debug.Write(SqlExcep.Message)
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Takes no input and returns everything rTaxDetRet yields as XML. Unlike the order-sheet
    ''' methods, it fills the class-level DS and SqlDataAdap fields. Those fields are shared with
    ''' the other methods of the class and are replaced on every call.
    ''' </summary>
    <WebMethod(Description:="Default Tax Details To Ret")> _
    Public Function GetAllTaxDet() As XmlDocument
        Dim SqlCommand As SqlCommand
        Dim SqlParameter As New SqlParameter

        DS = New DataSet
        ' MakeConnect runs outside the Try, so a failure there propagates without DisposeConnect
        ' being called by this method.
        MakeConnect()
        Try
            SqlCommand = New SqlCommand
            SqlParameter = New SqlParameter
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "rTaxDetRet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlDataAdap = New SqlDataAdapter(SqlCommand)
            SqlDataAdap.Fill(DS)
            ' The connection is released as soon as the data is in DS, so building the XML runs
            ' with the connection already released.
            DisposeConnect()
            GetAllTaxDet = New XmlDocument
            GetAllTaxDet = GetXMLDoc(DS)
            Return GetAllTaxDet
        Catch Ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    <WebMethod(Description:="Po Tax Details To Get")> _
    Public Function PoTaxFabricRet(ByVal lngPoNo As Long) As XmlDocument
        Dim SqlCommand As SqlCommand
        Dim SqlParameter As New SqlParameter

        DS = New DataSet
        MakeConnect()
        Dim lngSizeId As Long
        Try
            SqlCommand = New SqlCommand
            SqlParameter = New SqlParameter
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "rPoTaxPoDtlRet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' @PoNo goes through Val and is sent as a Double, like the other numeric keys in this
            ' file.
            SqlParameter = SqlCommand.Parameters.Add("@PoNo", Val(lngPoNo))
            SqlParameter = SqlCommand.Parameters.Add("@PoType", "F")
            SqlDataAdap = New SqlDataAdapter(SqlCommand)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            PoTaxFabricRet = New XmlDocument
            PoTaxFabricRet = GetXMLDoc(DS)
            Return PoTaxFabricRet
        Catch Ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    <WebMethod(Description:="Po Tax Details To Get")> _
    Public Function PoTaxProcessRet(ByVal lngPoNo As Long) As XmlDocument
        Dim SqlCommand As SqlCommand
        Dim SqlParameter As New SqlParameter

        DS = New DataSet
        MakeConnect()
        Dim lngSizeId As Long
        Try
            SqlCommand = New SqlCommand
            SqlParameter = New SqlParameter
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "rPoTaxPoDtlRet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParameter = SqlCommand.Parameters.Add("@PoNo", Val(lngPoNo))
            SqlParameter = SqlCommand.Parameters.Add("@PoType", "T")
            SqlDataAdap = New SqlDataAdapter(SqlCommand)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            PoTaxProcessRet = New XmlDocument
            PoTaxProcessRet = GetXMLDoc(DS)
            Return PoTaxProcessRet
        Catch Ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Hands the order id straight to RegenerateOrderWise and returns its string unchanged.
    ''' </summary>
    <WebMethod(Description:=" Regeneration of Order")> _
    Public Function RegenerateOrder(ByVal lngOrderId As Long) As String
        RegenerateOrder = RegenerateOrderWise(lngOrderId)
    End Function

    ''' <summary>
    ''' Regenerates the bill of materials for each row of the first table in the posted document. It
    ''' calls RegenerateWOBOM once per row, passing that row's WoNo, OrderId and UnitId.
    ''' </summary>
    <WebMethod(Description:=" Regeneration of BOM")> _
    Public Function RegenerateBOM(ByVal XmlDoc As XmlDocument) As String
        Dim DTS As New DataSet
        Dim lngOrderId As Long
        Dim lngWONo As Long
        Dim intCntrRows As Integer
        Dim lngUnitid As Long
        DTS = RetDataSet(XmlDoc)
        ' If CheckData rejects the data set, the call ends with the text "Records Not Found"
        ' before any regeneration runs.
        If CheckData(DTS) = False Then
            RegenerateBOM = "Records Not Found"
            Exit Function
        End If
        ' Rows are handled in document order. An exception from RegenerateWOBOM stops the loop and
        ' propagates, and the rows before it have already been processed.
        For intCntrRows = 0 To DTS.Tables(0).Rows.Count - 1
            With DTS.Tables(0).Rows(intCntrRows)
                ' Val reads the leading number of a text value, so "125" gives 125 and text
                ' starting with no digits gives 0. The resulting Double is then narrowed to Long.
                lngWONo = Val(.Item("WoNo"))
                lngOrderId = Val(.Item("OrderId"))
                lngUnitid = Val(.Item("UnitId"))
            End With
            ' Nothing is assigned to the return value after the loop, so a successful run returns
            ' no text.
            RegenerateWOBOM(lngWONo, lngOrderId, lngUnitid)
        Next
    End Function

    ''' <summary>
    ''' Reads rows from TempSlnoRet and writes a running serial number for each Ipono through
    ''' TempSlnoInsert. It makes one insert call per row, all on the same connection.
    ''' </summary>
    <WebMethod(Description:="Order Slno Details To Update")> _
    Public Function OrderSlnoInsert()
        Dim SqlCommand As SqlCommand
        Dim SqlParameter As New SqlParameter

        DS = New DataSet
        MakeConnect()
        Dim lngOrderSlno, lngSizeId, lngIPONo As Long
        Dim intCnt As Long
        Try
            SqlCommand = New SqlCommand
            SqlParameter = New SqlParameter
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "TempSlnoRet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlDataAdap = New SqlDataAdapter(SqlCommand)
            SqlDataAdap.Fill(DS)
            ' Starting at 0 forces a reset on the first row with a non-zero Ipono. Because
            ' lngOrderSlno also starts at 0, a leading Ipono of 0 is numbered from 1 as well.
            lngIPONo = 0
            For intCnt = 0 To DS.Tables(0).Rows.Count - 1
                With DS.Tables(0).Rows(intCnt)
                    ' The counter restarts whenever Ipono differs from the previous row, so
                    ' numbering runs per consecutive block. Ipono values 5, 5, 7 get 1, 2, 1,
                    ' while 5, 7, 5 get 1, 1, 1, so rows of one Ipono must arrive together from
                    ' TempSlnoRet.
                    If lngIPONo <> Val(.Item("Ipono")) Then
                        lngOrderSlno = 0
                        lngIPONo = Val(.Item("Ipono"))
                    End If
                    lngOrderSlno = lngOrderSlno + 1
                    ' A new command is built for each row so its parameter collection starts
                    ' empty. Reusing one command would send each parameter name again on every
                    ' row.
                    SqlCommand = New SqlCommand
                    SqlParameter = New SqlParameter
                    Try
                        With SqlCommand
                            .Connection = SqlCon
                            .CommandText = "TempSlnoInsert"
                            .CommandType = CommandType.StoredProcedure
                            ' The command takes whatever the shared sqlTran field holds at this
                            ' point, because this method neither begins nor commits a transaction
                            ' itself.
                            .Transaction = sqlTran
                        End With
                        SqlParameter = SqlCommand.Parameters.Add("@OrderSlno", Val(lngOrderSlno))
                        SqlParameter = SqlCommand.Parameters.Add("@Ipono", Val(lngIPONo))
                        SqlParameter = SqlCommand.Parameters.Add("@OrderId", Val(.Item("OrderId")))
                        SqlCommand.ExecuteNonQuery()
                    Catch Ex As Exception
                        Throw
                    End Try
                End With
            Next intCnt
            DisposeConnect()
            Return OrderSlnoInsert
        Catch Ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

#Region " Order Transfer CHange "

    ''' <summary>
    ''' Runs AOrderTransfer with the company, buyer and Ipono values in a single non-query call.
    ''' Errors are not thrown: the full exception text is returned as the result. A successful call
    ''' leaves the result unassigned.
    ''' </summary>
    <WebMethod(Description:="Order Transfer Update")> _
     Public Function OrderTranfer(ByVal lngCompanyId As Integer, ByVal lngBuyerId As Integer, ByVal lngIpono As Integer) As String
        Dim SqlCommand As New SqlCommand
        Dim SqlParameter As New SqlParameter
        SqlCommand = New SqlCommand
        SqlParameter = New SqlParameter
        Try
            MakeConnect()
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "AOrderTransfer"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            SqlParameter = SqlCommand.Parameters.Add("@CompanyId", Val(lngCompanyId))
            SqlParameter = SqlCommand.Parameters.Add("@BuyerId", Val(lngBuyerId))
            SqlParameter = SqlCommand.Parameters.Add("@Ipono", Val(lngIpono))
            SqlCommand.ExecuteNonQuery()
            SqlCommand = Nothing
            SqlParameter = Nothing
        Catch Ex As Exception
            ' Ex.ToString includes the exception type and stack trace, not just the message that
            ' VTimeAndStudySave returns.
            OrderTranfer = Ex.ToString
        Finally
            ' The connection is released whether the call succeeded or returned error text.
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "  Color Transfer Change "

    ''' <summary>
    ''' Calls Callavel_ColorTransfer to replace one colour value with another for an order. It
    ''' returns error text the same way OrderTranfer does.
    ''' </summary>
    <WebMethod(Description:="Color Transfer Update")> _
Public Function ColorTranfer(ByVal orderid As Integer, ByVal oldcol As String, ByVal newcol As String) As String
        Dim SqlCommand As New SqlCommand
        Dim SqlParameter As New SqlParameter
        SqlCommand = New SqlCommand
        SqlParameter = New SqlParameter
        Try
            MakeConnect()
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "Callavel_ColorTransfer"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' These values go to the procedure as received, without Val. The order id therefore
            ' keeps its Integer type, and the colours are sent as strings.
            SqlParameter = SqlCommand.Parameters.Add("@Orderid", orderid)
            SqlParameter = SqlCommand.Parameters.Add("@OldColor", oldcol)
            SqlParameter = SqlCommand.Parameters.Add("@NewColor", newcol)
            SqlCommand.ExecuteNonQuery()
            SqlCommand = Nothing
            SqlParameter = Nothing
        Catch Ex As Exception
            ColorTranfer = Ex.ToString
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "TimeandstudyMastermethod"
    <WebMethod()> _
    Public Function VTimeAndStudySave(ByVal XmlDoc As XmlDocument) As String
        Dim TimeAndStudy As New DataSet("TimeAndStudy")
        Dim SqlCommand As SqlCommand
        Dim SqlComm As SqlCommand
        Dim Item As SqlParameter
        Dim SqlpParam As SqlParameter
        Dim SqlTrans As SqlTransaction
        Dim i As Integer
        Dim lngTimeStudyID
        Dim SqlParameter As SqlParameter
        Dim SqlParameter1 As SqlParameter
        Try

            ' The posted XML must contain the tables tblTimeAndStudyHdr and tblTimeAndStudyDtl,
            ' and only the first header row is read.
            TimeAndStudy = RetDataSet(XmlDoc)
            MakeConnect()
            ' The transaction is kept in the shared sqlTran field, so both commands below join it
            ' and the Catch blocks can roll it back.
            sqlTran = SqlCon.BeginTransaction()
            SqlCommand = New SqlCommand
            Item = New SqlParameter
            SqlParameter = New SqlParameter
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "VSaveTimeAndStudyMaster"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' @TimeStudyID is sent in from the header row and read back after execution, and
            ' detail rows use whatever value the procedure leaves in it. If the header sends 0 and
            ' the procedure sets 57, every detail row gets 57.
            SqlParameter = SqlCommand.Parameters.Add("@TimeStudyID", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("TimeStudyID"))
            SqlParameter.Direction = ParameterDirection.InputOutput
            ' Setting DbType after Add makes the parameter Int32, whatever type was inferred from
            ' the header value.
            SqlParameter.DbType = DbType.Int32
            Item = SqlCommand.Parameters.Add("@Optype", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("optype"))
            Item = SqlCommand.Parameters.Add("@Garmentid", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("Garmentid"))
            Item = SqlCommand.Parameters.Add("@Orderid", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("Orderid"))
            Item = SqlCommand.Parameters.Add("@Orderno", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("Orderno"))
            Item = SqlCommand.Parameters.Add("@Style", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("Style"))
            Item = SqlCommand.Parameters.Add("@TimeStudyDt", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("TimeStudyDt"))
            Item = SqlCommand.Parameters.Add("@UserID", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("UserID"))
            Item = SqlCommand.Parameters.Add("@Qty", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("Qty"))
            Item = SqlCommand.Parameters.Add("@TotAllMach", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("TotAllmach"))
            Item = SqlCommand.Parameters.Add("@ComOnePices", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("ComOnePices"))
            Item = SqlCommand.Parameters.Add("@DayProd", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("DayProd"))
            Item = SqlCommand.Parameters.Add("@DayRequired", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("DayRequired"))
            Item = SqlCommand.Parameters.Add("@ConThreadPices", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("ConThreadPices"))
            Item = SqlCommand.Parameters.Add("@TotConThread", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("TotConThread"))
            Item = SqlCommand.Parameters.Add("@Pcmc", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("pcmc"))
            Item = SqlCommand.Parameters.Add("@Efficiency", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("Efficiency"))
            Item = SqlCommand.Parameters.Add("@OneSetReqMach", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("OneSetReqMach"))
            Item = SqlCommand.Parameters.Add("@Utilised", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("Utilised"))
            Item = SqlCommand.Parameters.Add("@spi", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("spi"))
            Item = SqlCommand.Parameters.Add("@Target", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("Target"))
            Item = SqlCommand.Parameters.Add("@Manual", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("Manual"))
            Item = SqlCommand.Parameters.Add("@CostPerPcs", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("CostPerPcs"))
            Item = SqlCommand.Parameters.Add("@Workhr", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("Workhr"))
            Item = SqlCommand.Parameters.Add("@totcostperhr", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("totcostperhr"))
            Item = SqlCommand.Parameters.Add("@ShiftHours", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("ShiftHours"))
            Item = SqlCommand.Parameters.Add("@WorkDays", TimeAndStudy.Tables("tblTimeAndStudyHdr").Rows(0).Item("WorkDays"))
            SqlCommand.ExecuteNonQuery()
            ' lngTimeStudyID has no declared type, so it holds the returned parameter object as
            ' is.
            lngTimeStudyID = SqlParameter.Value
            SqlComm = New SqlCommand
            With SqlComm

                .Connection = SqlCon
                .CommandText = "VSaveTimeAndStudyDetail"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
                i = 0
                SqlpParam = New SqlParameter
                ' With no detail rows the loop body never runs, and only the header is committed.
                Do While i < TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows.Count
                    SqlpParam = SqlComm.Parameters.Add("@Optype", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("Optype"))
                    ' Every detail row gets the header's returned ID; no TimeStudyID column is
                    ' read from the detail table.
                    SqlpParam = SqlComm.Parameters.Add("@TimeStudyID", lngTimeStudyID)
                    SqlpParam = SqlComm.Parameters.Add("@OperationID", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("OperationID"))
                    SqlpParam = SqlComm.Parameters.Add("@Slno", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("Slno"))
                    SqlpParam = SqlComm.Parameters.Add("@MachTypeID", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("MachTypeID"))
                    SqlpParam = SqlComm.Parameters.Add("@MachineID", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("MachineID"))
                    SqlpParam = SqlComm.Parameters.Add("@NeedleDesc", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("NeedleDesc"))
                    SqlpParam = SqlComm.Parameters.Add("@Target", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("Target"))
                    SqlpParam = SqlComm.Parameters.Add("@PcsPerHr", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("PcsPerHr"))
                    SqlpParam = SqlComm.Parameters.Add("@StitchLength", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("StitchLength"))
                    SqlpParam = SqlComm.Parameters.Add("@Spi", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("Spi"))
                    SqlpParam = SqlComm.Parameters.Add("@NeedleFactor", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("NeedleFactor"))
                    SqlpParam = SqlComm.Parameters.Add("@ThreadConsum", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("ThreadConsum"))
                    SqlpParam = SqlComm.Parameters.Add("@ConeLen", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("ConeLen"))
                    SqlpParam = SqlComm.Parameters.Add("@Type", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("Type"))
                    SqlpParam = SqlComm.Parameters.Add("@TotNos", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("TotNos"))
                    SqlpParam = SqlComm.Parameters.Add("@Wages", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("Wages"))
                    SqlpParam = SqlComm.Parameters.Add("@Rate", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("Rate"))
                    SqlpParam = SqlComm.Parameters.Add("@Grade", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("Grade"))
                    SqlpParam = SqlComm.Parameters.Add("@ThreadID", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("ThreadID"))
                    SqlpParam = SqlComm.Parameters.Add("@Costperhr", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("Costperhr"))
                    SqlpParam = SqlComm.Parameters.Add("@Sec", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("Sec"))
                    SqlpParam = SqlComm.Parameters.Add("@Allowance", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("Allowance"))
                    SqlpParam = SqlComm.Parameters.Add("@Freq", TimeAndStudy.Tables("tblTimeAndStudyDtl").Rows(i).Item("Freq"))
                    SqlComm.ExecuteNonQuery()
                    i = i + 1
                    ' The parameters must be cleared after each row because the same command
                    ' object is reused. Without this, the second row would send @Optype and every
                    ' other name twice.
                    SqlComm.Parameters.Clear()
                    SqlpParam = New SqlParameter
                Loop
            End With
            ' Commit runs only after the header and all detail rows have succeeded. Any exception
            ' before this point leads to a rollback in the handlers below.
            sqlTran.Commit()

            ' Assigning the Object ID to the String result converts it to text, so 57 becomes
            ' "57".
            VTimeAndStudySave = lngTimeStudyID
        Catch SqlEx As SqlException
            ' sqlTran can still be Nothing when the failure came before BeginTransaction, for
            ' example while reading the XML or connecting, so it is checked first.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            ' The trailing "~" marks the result as an error message rather than an ID.
            VTimeAndStudySave = SqlEx.Message & "~"

        Catch Ex As Exception
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            VTimeAndStudySave = Ex.Message & "~"

        Finally
            DisposeConnect()
            ' Resetting sqlTran stops the finished transaction from being picked up by later
            ' commands that read the shared field.
            sqlTran = Nothing
            SqlCommand = Nothing
            SqlComm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the time-study report rows from VGetTimeandStudyRpt for one ID as XML. The Return
    ''' value is built before the Finally block releases the connection.
    ''' </summary>
    <WebMethod(Description:="Hourwise to Get")> _
    Public Function TimeStudyRet_Rpt(ByVal lngtimestudyid As Long) As XmlDocument
        Dim SqlCommand As SqlCommand
        Dim SqlParameter As New SqlParameter
        DS = New DataSet
        ' As in GetAllTaxDet, MakeConnect runs outside the Try, so a failure to connect skips the
        ' Finally block below.
        MakeConnect()
        Try
            SqlCommand = New SqlCommand
            SqlParameter = New SqlParameter
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "VGetTimeandStudyRpt"
                .CommandType = CommandType.StoredProcedure

            End With
            SqlParameter = SqlCommand.Parameters.Add("@timestudyid", Val(lngtimestudyid))
            SqlDataAdap = New SqlDataAdapter(SqlCommand)
            SqlDataAdap.Fill(DS)

            TimeStudyRet_Rpt = New XmlDocument
            TimeStudyRet_Rpt = GetXMLDoc(DS)
            Return TimeStudyRet_Rpt
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

#End Region
End Class
