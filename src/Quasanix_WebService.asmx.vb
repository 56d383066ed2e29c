Imports System.Web
Imports System.Web.Services
Imports System.Data.SqlClient

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Sample Operation"

    ''' <summary>
    ''' Web method that saves one sample record and its detail rows in one database transaction. The
    ''' header row from tblSampleHdr is written first, and the sample number it yields keys every
    ''' assortment, fabric, trim, production-process and approval row after it. On success it
    ''' returns the header's SampsNo as text. On a SqlException it returns the error message
    ''' followed by "~". The Photo bytes are stored with the header.
    ''' </summary>
    <WebMethod(Description:="Sample Save")> _
    Public Function kSampleSave(ByVal xmlDoc As Xml.XmlDocument, ByVal GetFilePathName As String, ByVal Photo() As Byte) As String
        Dim sqlCmd As SqlClient.SqlCommand
        Dim cmdPara As New SqlClient.SqlParameter
        Dim lc_count As Integer
        Dim strResult As String
        Dim lc_count_d As Long
        Dim pParaSampsNo As New SqlClient.SqlParameter
        Dim lc_count_u As Long
        Dim pParaSampNo As SqlClient.SqlParameter
        ' Both are Integer: strSampNo keys every detail row written below, and strSampsNo becomes
        ' the method's return value.
        Dim strSampsNo, strSampNo As Integer
        ' The empty DataSet created here is replaced at once by the one RetDataSet builds from the
        ' XML, so every table and column name read below must exist in that DataSet.
        Dim ds As New DataSet("SampleMst")

        ds = RetDataSet(xmlDoc)

        ' MakeConnect is called before a transaction is begun on SqlCon, and DisposeConnect runs
        ' in Finally. SqlCon and sqlTran are not declared in this method, so they are state held
        ' by the class. Only SqlException is caught here; any other exception propagates to the
        ' caller after Finally has run.
        Try
            ' -- Make Connection of DataBase 
            MakeConnect()
            ' -- Start Transaction
            sqlTran = SqlCon.BeginTransaction

            'Header
            If ds.Tables.Count <> 0 Then
                ' Reached only when RetDataSet produced at least one table. Otherwise no command
                ' runs, the empty transaction is committed, and strResult is never assigned, so
                ' the method returns Nothing.
                sqlCmd = New SqlCommand()
                cmdPara = New SqlParameter()
                ' Setting Transaction is required because ADO.NET will not execute a command on a
                ' connection with a pending local transaction unless the command is enlisted in
                ' it. Every detail command below repeats the same four settings, so all writes
                ' commit or roll back together.
                With sqlCmd
                    .Connection = SqlCon
                    .CommandText = "kSampleHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' Only the first row of tblSampleHdr is read; any further header rows are ignored.
                ' If that table is absent, this line throws a NullReferenceException, which the
                ' outer handler does not catch.
                With ds.Tables("tblSampleHdr").Rows(0)
                    ' @SampsNo and @SampNo are InputOutput so the stored procedure can hand back
                    ' numbers it assigns. The values sent in are whatever Val makes of the row:
                    ' "1045" becomes 1045, and an empty or non-numeric field becomes 0.
                    pParaSampsNo = sqlCmd.Parameters.Add("@SampsNo", Val(.Item("SampsNo")))
                    pParaSampsNo.Direction = ParameterDirection.InputOutput
                    ' Add(name, value) infers the parameter type from the value, and Val returns a
                    ' Double, so the type is reset to Int here, as it is for @SampNo. The other
                    ' Val-based parameters keep the inferred floating-point type.
                    pParaSampsNo.SqlDbType = SqlDbType.Int
                    cmdPara = sqlCmd.Parameters.Add("@finyeaR", Val(.Item("finyear")))
                    pParaSampNo = sqlCmd.Parameters.Add("@SampNo", Val(.Item("SampNo")))
                    pParaSampNo.Direction = ParameterDirection.InputOutput
                    pParaSampNo.SqlDbType = SqlDbType.Int
                    ' SampDate is passed as the raw column value without Trim, so it keeps the
                    ' type the row holds. The other date-like fields, such as DelReqDate and
                    ' OrderDt, are sent as trimmed strings for the procedure to interpret.
                    cmdPara = sqlCmd.Parameters.Add("@SampDate", .Item("SampDate"))
                    cmdPara = sqlCmd.Parameters.Add("@BuyerID", Val(.Item("BuyerID")))
                    cmdPara = sqlCmd.Parameters.Add("@GarmentID", Val(.Item("GarmentID")))
                    cmdPara = sqlCmd.Parameters.Add("@CountryID", Val(.Item("CountryID")))
                    cmdPara = sqlCmd.Parameters.Add("@CompID", Val(.Item("CompID")))
                    cmdPara = sqlCmd.Parameters.Add("@Quantity", Val(.Item("Quantity")))
                    ' Trim converts the column value to a String and strips leading and trailing
                    ' spaces, so "  Rush  " is sent as "Rush".
                    cmdPara = sqlCmd.Parameters.Add("@Instructions", Trim(.Item("Instructions")))
                    cmdPara = sqlCmd.Parameters.Add("@PatternType", Trim(.Item("PatternType")))
                    cmdPara = sqlCmd.Parameters.Add("@Purpose", Trim(.Item("Purpose")))
                    cmdPara = sqlCmd.Parameters.Add("@FabricWash", Trim(.Item("FabricWash")))
                    cmdPara = sqlCmd.Parameters.Add("@GMTWash", Trim(.Item("GMTWash")))
                    cmdPara = sqlCmd.Parameters.Add("@DelReqDate", Trim(.Item("DelReqDate")))
                    cmdPara = sqlCmd.Parameters.Add("@MFinished", Trim(.Item("MFinished")))
                    cmdPara = sqlCmd.Parameters.Add("@UserId", Trim(.Item("UserID")))
                    cmdPara = sqlCmd.Parameters.Add("@Style", Trim(.Item("Style")))
                    cmdPara = sqlCmd.Parameters.Add("@WashDesc", Trim(.Item("WashDesc")))
                    cmdPara = sqlCmd.Parameters.Add("@SBoth", Trim(.Item("SBoth")))
                    cmdPara = sqlCmd.Parameters.Add("@Others", Trim(.Item("Others")))
                    cmdPara = sqlCmd.Parameters.Add("@EnqNo", Val(.Item("EnqNo")))
                    cmdPara = sqlCmd.Parameters.Add("@OrderId", Val(.Item("OrderID")))
                    cmdPara = sqlCmd.Parameters.Add("@Type", Trim(.Item("Type")))
                    cmdPara = sqlCmd.Parameters.Add("@OrderNo", Trim(.Item("OrderNO")))
                    cmdPara = sqlCmd.Parameters.Add("@IpoNo", Trim(.Item("IpoNo")))
                    cmdPara = sqlCmd.Parameters.Add("@OrderDt", Trim(.Item("OrderDt")))
                    cmdPara = sqlCmd.Parameters.Add("@FabType", Trim(.Item("FabType")))
                    cmdPara = sqlCmd.Parameters.Add("@SampleType", Trim(.Item("SampleType")))
                    cmdPara = sqlCmd.Parameters.Add("@GarmentType", Trim(.Item("GarmentType")))
                    cmdPara = sqlCmd.Parameters.Add("@GSM", Trim(.Item("GSM")))
                    cmdPara = sqlCmd.Parameters.Add("@WGT", Trim(.Item("Wgt")))
                    cmdPara = sqlCmd.Parameters.Add("@ArtNo", Trim(.Item("ArtNo")))
                    cmdPara = sqlCmd.Parameters.Add("@Reference", Trim(.Item("Reference")))
                    cmdPara = sqlCmd.Parameters.Add("@ReqTime", Trim(.Item("ReqTime")))
                    cmdPara = sqlCmd.Parameters.Add("@ImporterID", Val(.Item("ImporterID")))
                    cmdPara = sqlCmd.Parameters.Add("@AmendHis", Trim(.Item("AmendHis")))
                    cmdPara = sqlCmd.Parameters.Add("@Label", Trim(.Item("Label")))
                    cmdPara = sqlCmd.Parameters.Add("@SeasonID", Val(.Item("SeasonId")))
                    cmdPara = sqlCmd.Parameters.Add("@SuppId", Val(.Item("SuppId")))
                    ' The picture bytes come from the Photo argument, not from the XML, so the
                    ' image travels alongside the document in the same call.
                    cmdPara = sqlCmd.Parameters.Add("@SamplePict", Photo)
                    cmdPara = sqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    cmdPara = sqlCmd.Parameters.Add("@ModelNo", Trim(.Item("ModelNo")))
                    cmdPara = sqlCmd.Parameters.Add("@UOMId", Val(.Item("UOMId")))
                    cmdPara = sqlCmd.Parameters.Add("@WITHGSP", Trim(.Item("WITHGSP")))
                    cmdPara = sqlCmd.Parameters.Add("@CostNo", Val(.Item("CostNo")))
                    cmdPara = sqlCmd.Parameters.Add("@Fabric", Trim(.Item("Fabric")))
                    cmdPara = sqlCmd.Parameters.Add("@PackingIns", Trim(.Item("PackingIns")))
                    cmdPara = sqlCmd.Parameters.Add("@FabricOrigin", Trim(.Item("FabricOrigin")))
                    cmdPara = sqlCmd.Parameters.Add("@SampleSize", Trim(.Item("SampleSize")))
                    cmdPara = sqlCmd.Parameters.Add("@CadRcdDate", Trim(.Item("CadRcdDate")))
                    cmdPara = sqlCmd.Parameters.Add("@OriginalSampleReceiptDate", Trim(.Item("OriginalSampleReceiptDate")))
                    cmdPara = sqlCmd.Parameters.Add("@FabricRcdTargetDate", Trim(.Item("FabricRcdTargetDate")))
                    cmdPara = sqlCmd.Parameters.Add("@FabricRcdDate", Trim(.Item("FabricRcdDate")))
                    cmdPara = sqlCmd.Parameters.Add("@SampleSendingDate", Trim(.Item("SampleSendingDate")))
                    cmdPara = sqlCmd.Parameters.Add("@EmbroideryDesc", Trim(.Item("EmbroideryDesc")))
                    cmdPara = sqlCmd.Parameters.Add("@PrintDesc", Trim(.Item("PrintDesc")))
                    cmdPara = sqlCmd.Parameters.Add("@DivId", Val(.Item("DivId")))
                    cmdPara = sqlCmd.Parameters.Add("@OrigSampleReq", Trim(.Item("OrigSampleReq")))

                    cmdPara = sqlCmd.Parameters.Add("@Approved", Trim(.Item("Approved")))

                    ' Runs the header save. A SqlException here skips every detail section and
                    ' goes straight to the Catch, which rolls back.
                    sqlCmd.ExecuteNonQuery()

                    ' Only an OpType equal to "New" reads the numbers the procedure wrote back.
                    ' Any other value reuses the numbers already in the row. Example: for "New"
                    ' with the procedure returning SampNo 1045 and SampsNo 17, the detail rows
                    ' below are keyed by 1045 and the method returns "17".
                    If Trim(.Item("OpType")) = "New" Then
                        strSampNo = pParaSampNo.Value
                        strSampsNo = pParaSampsNo.Value
                    Else
                        ' For existing samples the numbers come from the row through Val, so
                        ' "1045" gives 1045. The Double that Val returns is narrowed into the
                        ' Integer variables.
                        strSampNo = Val(.Item("SampNo"))
                        strSampsNo = Val(.Item("SampsNo"))
                    End If
                End With

                ' Each detail section has its own Try that catches only NullReferenceException.
                ' When the XML carried no such table, ds.Tables(name) returns Nothing, and the
                ' section is skipped while the save continues. A NullReferenceException partway
                ' through a loop also ends that section, and rows already executed stay in the
                ' transaction.
                Try
                    'Assortment
                    If ds.Tables("tblSampleAssort").Rows.Count <> 0 Then
                        With ds.Tables("tblSampleAssort")
                            ' One stored-procedure call per row, in row order. Each row carries
                            ' its own OpType, so a single save can send different operations for
                            ' different assortment lines.
                            For lc_count = 0 To .Rows.Count - 1
                                ' A fresh command is built for each row because parameters
                                ' accumulate on a SqlCommand. Reusing one command would mean
                                ' clearing its Parameters before each row.
                                sqlCmd = New SqlCommand()
                                cmdPara = New SqlParameter()
                                sqlCmd.Connection = SqlCon
                                sqlCmd.CommandText = "kSampleAssortSave"
                                sqlCmd.CommandType = CommandType.StoredProcedure
                                sqlCmd.Transaction = sqlTran
                                ' Every child row is keyed by the SampNo chosen after the header
                                ' save, not by any sample number in the detail row itself.
                                cmdPara = sqlCmd.Parameters.Add("@SampNo", Val(strSampNo))
                                cmdPara = sqlCmd.Parameters.Add("@OrdID", Val(.Rows(lc_count).Item("OrdID")))
                                cmdPara = sqlCmd.Parameters.Add("@Colour", Trim(.Rows(lc_count).Item("Colour")))
                                cmdPara = sqlCmd.Parameters.Add("@OrdQty", Val(.Rows(lc_count).Item("OrdQty")))
                                cmdPara = sqlCmd.Parameters.Add("@ASize", Trim(.Rows(lc_count).Item("ASize")))
                                cmdPara = sqlCmd.Parameters.Add("@SizeSlno", Val(.Rows(lc_count).Item("SizeSlno")))
                                cmdPara = sqlCmd.Parameters.Add("@ColorSlno", Val(.Rows(lc_count).Item("ColorSlno")))
                                cmdPara = sqlCmd.Parameters.Add("@OpType", Trim(.Rows(lc_count).Item("OpType")))

                                cmdPara = sqlCmd.Parameters.Add("@ColorId", Val(.Rows(lc_count).Item("ColorId")))

                                sqlCmd.ExecuteNonQuery()
                            Next lc_count
                        End With
                    End If
                Catch nre As NullReferenceException
                End Try

                ' Fabric lines follow the assortment pattern: the section is skipped if
                ' tblSampleFabricDtl is absent, otherwise there is one kSampleFabricSave call per
                ' row, all keyed by strSampNo.
                Try
                    'Fabric
                    If ds.Tables("tblSampleFabricDtl").Rows.Count <> 0 Then
                        With ds.Tables("tblSampleFabricDtl")
                            For lc_count = 0 To .Rows.Count - 1
                                sqlCmd = New SqlCommand()
                                cmdPara = New SqlParameter()
                                sqlCmd.Connection = SqlCon
                                sqlCmd.CommandText = "kSampleFabricSave"
                                sqlCmd.CommandType = CommandType.StoredProcedure
                                sqlCmd.Transaction = sqlTran
                                cmdPara = sqlCmd.Parameters.Add("@SampNo", Val(strSampNo))
                                cmdPara = sqlCmd.Parameters.Add("@FabID", Val(.Rows(lc_count).Item("FabID")))
                                cmdPara = sqlCmd.Parameters.Add("@Position", Trim(.Rows(lc_count).Item("Position")))
                                cmdPara = sqlCmd.Parameters.Add("@Fabric_ColorId", Val(.Rows(lc_count).Item("Fabric_ColorId")))
                                cmdPara = sqlCmd.Parameters.Add("@Garment_ColorId", Val(.Rows(lc_count).Item("Garment_ColorId")))
                                cmdPara = sqlCmd.Parameters.Add("@Qty", Val(.Rows(lc_count).Item("Qty")))
                                cmdPara = sqlCmd.Parameters.Add("@Cons", Val(.Rows(lc_count).Item("Cons")))
                                cmdPara = sqlCmd.Parameters.Add("@UOMId", Val(.Rows(lc_count).Item("UOMId")))
                                cmdPara = sqlCmd.Parameters.Add("@Allow", Val(.Rows(lc_count).Item("Allow")))
                                cmdPara = sqlCmd.Parameters.Add("@TotCons", Val(.Rows(lc_count).Item("TotCons")))
                                cmdPara = sqlCmd.Parameters.Add("@StylishId", Val(.Rows(lc_count).Item("StylishId")))
                                cmdPara = sqlCmd.Parameters.Add("@FromQuasanix", Trim(.Rows(lc_count).Item("FromQuasanix")))
                                cmdPara = sqlCmd.Parameters.Add("@MainFabric", Trim(.Rows(lc_count).Item("MainFabric")))
                                cmdPara = sqlCmd.Parameters.Add("@Source", Trim(.Rows(lc_count).Item("Source")))
                                cmdPara = sqlCmd.Parameters.Add("@SuppId", Val(.Rows(lc_count).Item("SuppId")))
                                cmdPara = sqlCmd.Parameters.Add("@SLNO", Val(.Rows(lc_count).Item("SLNO")))
                                cmdPara = sqlCmd.Parameters.Add("@Remarks", Trim(.Rows(lc_count).Item("Remarks")))
                                cmdPara = sqlCmd.Parameters.Add("@OpType", Trim(.Rows(lc_count).Item("OpType")))
                                sqlCmd.ExecuteNonQuery()
                            Next lc_count
                        End With
                    End If
                Catch nre As NullReferenceException
                End Try

                ' Trim lines follow the same pattern, with one kSampleTrimSave call per row of
                ' tblSampleTrims. Their row number is sent as @TSLNO rather than @SLNO.
                Try
                    'Trims
                    If ds.Tables("tblSampleTrims").Rows.Count <> 0 Then
                        With ds.Tables("tblSampleTrims")
                            For lc_count = 0 To .Rows.Count - 1
                                sqlCmd = New SqlCommand()
                                cmdPara = New SqlParameter()
                                sqlCmd.Connection = SqlCon
                                sqlCmd.CommandText = "kSampleTrimSave"
                                sqlCmd.CommandType = CommandType.StoredProcedure
                                sqlCmd.Transaction = sqlTran
                                cmdPara = sqlCmd.Parameters.Add("@SampNo", Val(strSampNo))
                                cmdPara = sqlCmd.Parameters.Add("@TrimID", Val(.Rows(lc_count).Item("TrimID")))
                                cmdPara = sqlCmd.Parameters.Add("@Garment_ColorId", Val(.Rows(lc_count).Item("Garment_ColorId")))
                                cmdPara = sqlCmd.Parameters.Add("@GrSize", Trim(.Rows(lc_count).Item("GrSize")))
                                cmdPara = sqlCmd.Parameters.Add("@Qty", Val(.Rows(lc_count).Item("Qty")))
                                cmdPara = sqlCmd.Parameters.Add("@Cons", Val(.Rows(lc_count).Item("Cons")))
                                cmdPara = sqlCmd.Parameters.Add("@UOMId", Val(.Rows(lc_count).Item("UOMId")))
                                cmdPara = sqlCmd.Parameters.Add("@Allow", Val(.Rows(lc_count).Item("Allow")))
                                cmdPara = sqlCmd.Parameters.Add("@TotCons", Val(.Rows(lc_count).Item("TotCons")))
                                cmdPara = sqlCmd.Parameters.Add("@StylishId", Val(.Rows(lc_count).Item("StylishId")))
                                cmdPara = sqlCmd.Parameters.Add("@FromQuasanix", Trim(.Rows(lc_count).Item("FromQuasanix")))
                                cmdPara = sqlCmd.Parameters.Add("@source", Trim(.Rows(lc_count).Item("source")))
                                cmdPara = sqlCmd.Parameters.Add("@suppId", Val(.Rows(lc_count).Item("suppId")))
                                cmdPara = sqlCmd.Parameters.Add("@Remarks", Trim(.Rows(lc_count).Item("Remarks")))
                                cmdPara = sqlCmd.Parameters.Add("@TSLNO", Val(.Rows(lc_count).Item("TSLNO")))
                                cmdPara = sqlCmd.Parameters.Add("@OpType", Trim(.Rows(lc_count).Item("OpType")))
                                sqlCmd.ExecuteNonQuery()
                            Next lc_count
                        End With
                    End If
                Catch nre As NullReferenceException
                End Try

                ' Production processes send only the process id, its serial number and OpType
                ' besides the sample number, with one kSampleProdProcess call per row.
                Try
                    ''''Production Process
                    If ds.Tables("tblProdProcess").Rows.Count <> 0 Then
                        With ds.Tables("tblProdProcess")
                            For lc_count = 0 To .Rows.Count - 1
                                sqlCmd = New SqlCommand()
                                cmdPara = New SqlParameter()
                                sqlCmd.Connection = SqlCon
                                sqlCmd.CommandText = "kSampleProdProcess"
                                sqlCmd.CommandType = CommandType.StoredProcedure
                                sqlCmd.Transaction = sqlTran
                                cmdPara = sqlCmd.Parameters.Add("@SampNo", Val(strSampNo))
                                cmdPara = sqlCmd.Parameters.Add("@ProdProcessID", Val(.Rows(lc_count).Item("ProdProcessID")))
                                cmdPara = sqlCmd.Parameters.Add("@SLNO", Val(.Rows(lc_count).Item("SLNO")))
                                cmdPara = sqlCmd.Parameters.Add("@OpType", Trim(.Rows(lc_count).Item("OpType")))
                                sqlCmd.ExecuteNonQuery()
                            Next lc_count
                        End With
                    End If
                Catch nre As NullReferenceException
                End Try

                ' Approval requests from tblApp go to kAppReq one row at a time. ExpDt is sent as
                ' trimmed text, like the header's date fields.
                Try
                    'Approval
                    If ds.Tables("tblApp").Rows.Count <> 0 Then
                        With ds.Tables("tblApp")
                            For lc_count = 0 To .Rows.Count - 1
                                sqlCmd = New SqlCommand()
                                cmdPara = New SqlParameter()
                                sqlCmd.Connection = SqlCon
                                sqlCmd.CommandText = "kAppReq"
                                sqlCmd.CommandType = CommandType.StoredProcedure
                                sqlCmd.Transaction = sqlTran
                                cmdPara = sqlCmd.Parameters.Add("@SampNo", Val(strSampNo))
                                cmdPara = sqlCmd.Parameters.Add("@AppDesc", Trim(.Rows(lc_count).Item("AppDesc")))
                                cmdPara = sqlCmd.Parameters.Add("@ExpDt", Trim(.Rows(lc_count).Item("ExpDt")))
                                cmdPara = sqlCmd.Parameters.Add("@SLNO", Val(.Rows(lc_count).Item("SLNO")))
                                cmdPara = sqlCmd.Parameters.Add("@OpType", Trim(.Rows(lc_count).Item("OpType")))
                                sqlCmd.ExecuteNonQuery()
                            Next lc_count
                        End With
                    End If
                Catch nre As NullReferenceException
                End Try

                'Detail
                strResult = strSampsNo

            End If
            ' Reached only when no SqlException occurred, so the header and all detail rows are
            ' committed as one unit. It also runs when the DataSet held no tables.
            sqlTran.Commit()
        Catch ex As SqlException
            ' Every command shared sqlTran, so rolling back undoes the header and any detail rows
            ' already executed in this call.
            sqlTran.Rollback()
            ' Failure text ends with "~", whereas success returns only the SampsNo digits, such as
            ' "17". A caller can tell the two apart by that trailing character.
            strResult = ex.Message & "~"
        Finally
            cmdPara = Nothing
            sqlCmd = Nothing
            ' sqlTran lives outside this method, so it is cleared here and no finished transaction
            ' stays referenced after the call.
            sqlTran = Nothing
            ' -- Destroy Connection as been opened
            DisposeConnect()
        End Try

        ' The result is the SampsNo text on success, the error message plus "~" after a
        ' SqlException, or Nothing when the DataSet held no tables.
        Return strResult

    End Function

#End Region

End Class
