Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Xml


Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    '' The data set object

#Region "Woven Order"

#Region "TdsHead"
    '''''''''''''''''''''''''' CODED TDS HEADSAVE ''''''''''''''''''''''''''

    ''' <summary>
    ''' TDSHEAD SAVE
    ''' </summary>
    ''' <remarks>Before TDS Entry, first TDS Head Save should be done by this function.
    '''          User define TDS Head for Value Addition & Trims can be save</remarks>

    <WebMethod(Description:="TDSHEAD SAVE")> _
    Public Function kTDSHEADSave(ByVal xmlDoc As Xml.XmlDocument) As String

        ' Sends every row of tblTDSHead to kTdsHeadSAVE inside one transaction. Each row carries
        ' its own OpType, and any failure rolls back all rows.
        Dim sqlCmd As SqlCommand
        Dim sqlPar As SqlParameter = New SqlParameter
        ' The DataSet named here is replaced by RetDataSet's result on the next line.
        Dim dsXls As DataSet = New DataSet("tblTDSHead")
        dsXls = RetDataSet(xmlDoc)
        MakeConnect()
        ''''''begin transaction
        sqlTran = SqlCon.BeginTransaction()
        Dim c As Integer
        Dim d As Long
        Dim x As Integer
        Dim Par As SqlParameter
        Try
            Dim dt As DataTable
            Dim I As Integer
            ' When the set has no tables, the empty transaction is committed. Because no Return
            ' runs on the success path, the caller then receives Nothing; only failures produce
            ' text.
            If dsXls.Tables.Count <> 0 Then
                sqlCmd = New SqlCommand
                sqlPar = New SqlParameter
                Try
                    ' If tblTDSHead is missing, this line raises NullReferenceException. The inner
                    ' handler below rolls back and returns that exception's message.
                    If dsXls.Tables("tblTDSHead").Rows.Count <> 0 Then
                        dt = dsXls.Tables("tblTDSHead")
                        For c = 0 To dt.Rows.Count - 1
                            ' A fresh command is built per row, so each row starts with an empty
                            ' parameter list while sharing the same transaction.
                            sqlCmd = New SqlCommand
                            sqlPar = New SqlParameter

                            sqlCmd.Connection = SqlCon
                            sqlCmd.CommandText = "kTdsHeadSAVE"
                            sqlCmd.CommandType = CommandType.StoredProcedure
                            sqlCmd.Transaction = sqlTran

                            sqlPar = sqlCmd.Parameters.Add("@HeadName", Trim(dt.Rows(c).Item("HeadName")))
                            sqlPar = sqlCmd.Parameters.Add("@HType", Trim(dt.Rows(c).Item("HType")))
                            sqlPar = sqlCmd.Parameters.Add("@HSect", Trim(dt.Rows(c).Item("HSect")))
                            sqlPar = sqlCmd.Parameters.Add("@Period", Trim(dt.Rows(c).Item("Period")))
                            ' Val turns empty or non-numeric text into 0. For example, a blank
                            ' TDSHeadsID is sent as 0.
                            sqlPar = sqlCmd.Parameters.Add("@Slno", Val(dt.Rows(c).Item("Slno")))
                            sqlPar = sqlCmd.Parameters.Add("@TDSHeadsID", Val(dt.Rows(c).Item("TDSHeadsID")))
                            sqlPar = sqlCmd.Parameters.Add("@OpType", Trim(dt.Rows(c).Item("OpType")))

                            sqlCmd.ExecuteNonQuery()
                        Next
                        dt = Nothing
                    End If
                Catch exp As NullReferenceException
                    ' Finally still runs after this Return, so the connection is disposed on this
                    ' path too.
                    sqlTran.Rollback()
                    Return exp.Message
                End Try
            End If

            sqlTran.Commit()
            '' functional code ends
        Catch exp As SqlException
            ' A SqlException from any row also undoes the rows that already executed in this
            ' transaction.
            sqlTran.Rollback()
            '' if error, then rollback the transaction
            Return exp.Message
        Finally
            sqlCmd = Nothing
            sqlTran = Nothing
            sqlPar = Nothing
            Call DisposeConnect()

        End Try
    End Function

#End Region

#Region "BuyerVise Sample Order Sheet Forwarding "


    ''' <summary>
    ''' Critical Path PHOTO RETRIVE
    ''' </summary>
    ''' <returns>DataSet</returns>
    ''' <remarks>This function is used to retrieve the Order Sheet & Sample Picture belongs to the Buyer
    '''          Picture mainly represents for Fabric Place a, Solid Color Image etc.,.</remarks>
    <WebMethod(Description:="Critical Path PHOTO RETRIVE")> _
    Public Function KCritPathPhotoRetrieve(ByVal lngOrderId As Integer, ByVal lngIpono As Integer, ByVal StrTranType As String, ByVal IntType As Integer) As DataSet

        ' Fills the shared DS with the result sets of KCriticalPhotoRetrieve for the given order
        ' number, IPO number, transaction type and type code. It returns that same DataSet object.
        Dim sqlCmd As SqlCommand 'Sql Command
        Dim sqlPar As SqlParameter = New SqlParameter 'Sql Parameter
        DS = New DataSet

        ''''''function code begins
        '' connect to database
        MakeConnect()
        Try

            sqlCmd = New SqlCommand
            sqlPar = New SqlParameter

            With sqlCmd
                .Connection = SqlCon
                .CommandText = "KCriticalPhotoRetrieve"
                .CommandType = CommandType.StoredProcedure
                ' This binds whatever the shared sqlTran holds at call time. The save methods in
                ' this class set it to Nothing in their Finally blocks.
                .Transaction = sqlTran
            End With

            ' Val applied to these Integer arguments returns a Double. So Parameters.Add infers a
            ' floating-point SQL type for them rather than int.
            sqlPar = sqlCmd.Parameters.Add("@OrderID", Val(lngOrderId))
            sqlPar = sqlCmd.Parameters.Add("@Ipono", Val(lngIpono))
            sqlPar = sqlCmd.Parameters.Add("@TranType", Trim(StrTranType))
            sqlPar = sqlCmd.Parameters.Add("@Type", Val(IntType))

            'adaptor object points to the sqlCom

            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            ' There is no Finally block, so DisposeConnect is called separately on the success
            ' path and in the handler.
            DisposeConnect()

            Return DS

        Catch exp As Exception
            DisposeConnect()
            Throw

        End Try

        '' functional code ends

    End Function


    ''' <summary>
    ''' Sample Picture Save 
    ''' </summary>
    ''' <returns>String</returns>
    ''' <remarks>This function is used to Save the Sample Picture &  Order Sheet of the Buyer
    '''          Picture mainly represents for Fabric Place a, Solid Color Image etc.,.</remarks>
    <WebMethod(Description:="Sample Picture Save ")> _
    Public Function BSamplePictureSave(ByVal xmlDoc As XmlDocument) As String

        ' Sends each row of the table USP_ORDER_IMAGE_MARK_SAVE to the stored procedure of the
        ' same name, in one transaction. It returns, as text, the scalar produced for the last
        ' row.
        Dim sqlCmd As SqlCommand
        Dim sqlPar As SqlParameter = New SqlParameter
        Dim xDs As DataSet = New DataSet()
        xDs = RetDataSet(xmlDoc)
        MakeConnect()
        ''''''begin transaction
        sqlTran = SqlCon.BeginTransaction()
        Dim c As Integer
        Dim d As Long
        Dim x As Integer
        Dim Par As SqlParameter
        Try
            ' If the set has tables but none with this name, Tables returns Nothing and the loop
            ' bound raises NullReferenceException. The SqlException handler does not catch that.
            If xDs.Tables.Count <> 0 Then

                For c = 0 To xDs.Tables("USP_ORDER_IMAGE_MARK_SAVE").Rows.Count - 1
                    sqlCmd = New SqlCommand
                    sqlPar = New SqlParameter

                    With sqlCmd
                        .Connection = SqlCon
                        .CommandText = "USP_ORDER_IMAGE_MARK_SAVE"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    Dim dr As DataRow = xDs.Tables("USP_ORDER_IMAGE_MARK_SAVE").Rows(c)
                    sqlPar = sqlCmd.Parameters.Add("@BUYERID", Val(dr("BUYERID")))
                    sqlPar = sqlCmd.Parameters.Add("@SEASONID", Val(dr("SEASONID")))
                    ' A positive IPONO is sent as its trimmed text. Zero, blank or non-numeric
                    ' values, for which Val gives 0, are sent as NULL. For example, "125" is sent
                    ' as "125", while "0" or "" becomes NULL. SAMPLENO follows the same rule
                    ' below.
                    If Val(dr("IPONO")) > 0 Then
                        sqlPar = sqlCmd.Parameters.Add("@IPONO", Trim(dr("IPONO")))
                    Else
                        sqlPar = sqlCmd.Parameters.Add("@IPONO", DBNull.Value)
                    End If
                    If Val(dr("SAMPLENO")) > 0 Then
                        sqlPar = sqlCmd.Parameters.Add("@SAMPLENO", Trim(dr("SAMPLENO")))
                    Else
                        sqlPar = sqlCmd.Parameters.Add("@SAMPLENO", DBNull.Value)
                    End If

                    sqlPar = sqlCmd.Parameters.Add("@IMAGE_NAME", Trim(dr("IMAGE_NAME")))
                    sqlPar = sqlCmd.Parameters.Add("@SAMPLE_TYPE_ID", Val(dr("SAMPLE_TYPE_ID")))
                    sqlPar = sqlCmd.Parameters.Add("@MARKING_IMAGE_ID", Val(dr("MARKING_IMAGE_ID")))
                    ' The update time comes from the server clock, not from the row. It is sent as
                    ' text in month/day/year order with a 24-hour hour.
                    sqlPar = sqlCmd.Parameters.Add("@LAST_UPDATION_ON", System.DateTime.Now.ToString("MM/dd/yyyy HH:mm"))
                    sqlPar = sqlCmd.Parameters.Add("@LAST_UPDATED_BY", Val(dr("LAST_UPDATED_BY")))
                    sqlPar = sqlCmd.Parameters.Add("@COMMENTS", Trim(dr("COMMENTS")))

                    ' ExecuteScalar's value is converted to Long and overwrites d on every row, so
                    ' only the last row's value is returned. With no rows, or no tables, d stays 0
                    ' and "0" is returned.
                    d = sqlCmd.ExecuteScalar()
                    dr = Nothing
                Next
            End If

            ' The commit happens before the Return, so the value returned belongs to saved rows.
            sqlTran.Commit()
            '' functional code ends
            Return d.ToString
        Catch exp As SqlException
            sqlTran.Rollback()
            '' if error, then rollback the transaction
            Return exp.Message
        Finally
            sqlCmd = Nothing
            sqlTran = Nothing
            sqlPar = Nothing
            Call DisposeConnect()

        End Try
    End Function


#End Region

#Region "Budget Entry"
    ''' <summary>
    ''' select Budget Details by Budget Id
    ''' </summary>
    <WebMethod(Description:="select Budget Details by Budget Id")> _
        Public Function SelectGblBudgetDtl(ByVal BudgetId As Long) As DataSet
        ' Fills the shared DS from SelectGblBudgetDtl for one budget id and returns it.
        Dim sqlCmd As SqlCommand 'Sql Command
        Dim sqlPar As SqlParameter = New SqlParameter 'Sql Parameter
        Dim intLoop As Integer = 0
        DS = New DataSet


        MakeConnect()
        Try

            sqlCmd = New SqlCommand
            sqlPar = New SqlParameter

            With sqlCmd
                .Connection = SqlCon
                .CommandText = "SelectGblBudgetDtl"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            ' Val converts the Long id to a Double, so the parameter is sent with a floating-point
            ' type.
            sqlPar = sqlCmd.Parameters.Add("@BudgetId", Val(BudgetId))

            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            SelectGblBudgetDtl = DS
            DisposeConnect()
            ' Exit Function returns the DataSet assigned on the line above. Finally still runs
            ' afterwards, so DisposeConnect is called a second time there and the shared sqlTran
            ' is set to Nothing.
            Exit Function

        Catch exp As Exception
            Throw

        Finally
            sqlTran = Nothing
            sqlCmd = Nothing
            sqlPar = Nothing
            Call DisposeConnect()
        End Try
    End Function

    <WebMethod()> _
    Public Function SaveGlobalBudget(ByVal XmlDoc As Xml.XmlDocument) As String
        ' Saves one budget. The header, from the first row of table 0, goes to spSaveGlobalBudget.
        ' Unless OpType is "Delete", every row of table 1 then goes to spSaveGlobalBudgetDtl. All
        ' of this runs in one transaction, and the method returns the budget id as text or an
        ' error message.
        Dim sqlCmd As SqlCommand
        Dim sqlPar As SqlParameter
        Dim sqlPar1 As SqlParameter = New SqlParameter
        Dim dsSet As DataSet = New DataSet()
        Dim result As String
        Dim strOpType As String
        sqlCmd = New SqlCommand
        sqlPar = New SqlParameter

        ' Tables are read by position rather than by name, so the header must be the first table
        ' and the details the second.
        dsSet = cnvtToDs(XmlDoc)

        Dim c As Integer
        Dim BudgetId As Long
        Dim x As Integer
        ' Unlike the earlier save methods, MakeConnect and BeginTransaction run inside the Try.
        ' Their failures are therefore caught below and returned as message text.
        Try
            MakeConnect()

            sqlTran = SqlCon.BeginTransaction()

            If dsSet.Tables.Count <> 0 Then

                Dim dr As DataRow = dsSet.Tables(0).Rows(0)

                ' This early value is overwritten after the header call, where BudgetId is
                ' resolved again.
                If (Trim(dr("OpType"))) <> "New" Then
                    BudgetId = Val(dr("BudgetId"))
                End If

                sqlCmd = New SqlCommand
                sqlPar = New SqlParameter
                With sqlCmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "spSaveGlobalBudget"
                    .Transaction = sqlTran
                End With
                ' @BudgetId is InputOutput Int. Whatever the row holds is sent, and for "New" the
                ' procedure's value is read back from this parameter.
                sqlPar1 = sqlCmd.Parameters.Add("@BudgetId", Val(dr("BudgetId")))
                sqlPar1.Direction = ParameterDirection.InputOutput
                sqlPar1.SqlDbType = SqlDbType.Int
                sqlPar = sqlCmd.Parameters.Add("@BudgetDate", Trim(dr("BudgetDate")))
                sqlPar = sqlCmd.Parameters.Add("@CompanyId", Val(dr("CompanyId")))
                sqlPar = sqlCmd.Parameters.Add("@Year", Trim(dr("Year")))
                sqlPar = sqlCmd.Parameters.Add("@CreatedBy", Val(dr("CreatedBy")))
                sqlPar = sqlCmd.Parameters.Add("@CreatedOn", Trim(dr("CreatedOn")))
                sqlPar = sqlCmd.Parameters.Add("@ModifiedBy", Val(dr("ModifiedBy")))
                sqlPar = sqlCmd.Parameters.Add("@ModifiedOn", Trim(dr("ModifiedOn")))
                sqlPar = sqlCmd.Parameters.Add("@Optype", Trim(dr("Optype")))

                ''''execute the command
                sqlCmd.ExecuteNonQuery()
                strOpType = Trim(dr("Optype"))

                If (Trim(dr("OpType"))) = "New" Then
                    ' Worked example: a "New" header is sent with BudgetId 0 and the procedure
                    ' writes back 12. Every detail row is then saved with @BudgetId 12, and "12"
                    ' is returned. For other OpTypes, the row's own BudgetId is kept.
                    BudgetId = sqlPar1.Value
                Else
                    BudgetId = Val(dr("BudgetId"))
                End If

                dr = Nothing

                ' For "Delete", only the header call runs and table 1 is never read, so it may be
                ' absent.
                If strOpType <> "Delete" Then
                    ' In every other case table 1 must exist. Tables(1) on a one-table set throws
                    ' IndexOutOfRangeException, which the general handler rolls back and reports
                    ' as text.
                    Dim dt As DataTable = dsSet.Tables(1)
                    For c = 0 To dt.Rows.Count - 1
                        sqlCmd = New SqlCommand
                        sqlPar = New SqlParameter

                        With sqlCmd
                            .Connection = SqlCon
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "spSaveGlobalBudgetDtl"
                            .Transaction = sqlTran
                        End With

                        sqlPar = sqlCmd.Parameters.Add("@BudgetDtlId", Val(dt.Rows(c)("BudgetDtlId")))
                        sqlPar = sqlCmd.Parameters.Add("@BudgetId", Val(BudgetId))
                        sqlPar = sqlCmd.Parameters.Add("@Jan", Val(dt.Rows(c)("Jan")))
                        sqlPar = sqlCmd.Parameters.Add("@Feb", Val(dt.Rows(c)("Feb")))
                        sqlPar = sqlCmd.Parameters.Add("@Mar", Val(dt.Rows(c)("Mar")))
                        sqlPar = sqlCmd.Parameters.Add("@Apr", Val(dt.Rows(c)("Apr")))
                        sqlPar = sqlCmd.Parameters.Add("@May", Val(dt.Rows(c)("May")))
                        sqlPar = sqlCmd.Parameters.Add("@Jun", Val(dt.Rows(c)("Jun")))
                        sqlPar = sqlCmd.Parameters.Add("@Jul", Val(dt.Rows(c)("Jul")))
                        sqlPar = sqlCmd.Parameters.Add("@Aug", Val(dt.Rows(c)("Aug")))
                        sqlPar = sqlCmd.Parameters.Add("@Sep", Val(dt.Rows(c)("Sep")))
                        sqlPar = sqlCmd.Parameters.Add("@Oct", Val(dt.Rows(c)("Oct")))
                        sqlPar = sqlCmd.Parameters.Add("@Nov", Val(dt.Rows(c)("Nov")))
                        sqlPar = sqlCmd.Parameters.Add("@Dec", Val(dt.Rows(c)("Dec")))
                        sqlPar = sqlCmd.Parameters.Add("@Total", Val(dt.Rows(c)("Total")))
                        sqlPar = sqlCmd.Parameters.Add("@BuyerId", Val(dt.Rows(c)("BuyerId")))
                        sqlPar = sqlCmd.Parameters.Add("@MerchandiserId", Val(dt.Rows(c)("MerchandiserId")))
                        sqlPar = sqlCmd.Parameters.Add("@SalesCountryId", Val(dt.Rows(c)("SalesCountryId")))
                        ' The header's OpType is applied to every detail row; the detail table's
                        ' own OpType column, if it has one, is not read.
                        sqlPar = sqlCmd.Parameters.Add("@Optype", strOpType)

                        sqlCmd.ExecuteNonQuery()
                    Next

                    dt = Nothing
                End If

                ' The commit sits inside the table check. With no tables, nothing is committed or
                ' rolled back here and result becomes "0", the default BudgetId.
                sqlTran.Commit()
                '' if everything goes fine, then commit the transction
            End If

            ' The Long id is converted to the String result, so 12 becomes "12".
            result = BudgetId
        Catch exp As SqlException
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            '' if error, then rollback the transaction
            result = exp.Message
        Catch exp As Exception
            ' Non-SQL failures, such as a missing column or table, also roll back. The guard
            ' covers the case where BeginTransaction was never reached and sqlTran holds Nothing.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            result = exp.Message
        Finally
            sqlTran = Nothing
            sqlCmd = Nothing
            sqlPar = Nothing
            Call DisposeConnect()
        End Try
        Return result
        '' functional code ends
    End Function
    <WebMethod(Description:="select Exist Merchandisers")> _
    Public Function SelectGblBudgetHdr(ByVal Year As Long) As DataSet
        ' Fills the shared DS from the procedure SelectGblBudgetHdr for one year and returns it.
        ' It follows the same call, Exit Function and Finally pattern as SelectGblBudgetDtl.
        Dim sqlCmd As SqlCommand 'Sql Command
        Dim sqlPar As SqlParameter = New SqlParameter 'Sql Parameter
        Dim intLoop As Integer = 0
        DS = New DataSet


        MakeConnect()
        Try

            sqlCmd = New SqlCommand
            sqlPar = New SqlParameter

            With sqlCmd
                .Connection = SqlCon
                .CommandText = "SelectGblBudgetHdr"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            sqlPar = sqlCmd.Parameters.Add("@Year", Val(Year))

            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            SelectGblBudgetHdr = DS
            DisposeConnect()
            Exit Function

        Catch exp As Exception
            Throw

        Finally
            sqlTran = Nothing
            sqlCmd = Nothing
            sqlPar = Nothing
            Call DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' select Record for the Year
    ''' </summary>
    <WebMethod(Description:="select Record for the Year")> _
    Public Function CheckRecordInYear(ByVal Year As Long, ByVal CompanyId As Long) As DataSet
        ' Returns whatever result sets spCheckRecordInYear produces for the given year and
        ' company. Whether a budget exists is left to the caller to judge from those rows.
        Dim sqlCmd As SqlCommand 'Sql Command
        Dim sqlPar As SqlParameter = New SqlParameter 'Sql Parameter
        Dim intLoop As Integer = 0
        DS = New DataSet


        MakeConnect()
        Try

            sqlCmd = New SqlCommand
            sqlPar = New SqlParameter

            With sqlCmd
                .Connection = SqlCon
                .CommandText = "spCheckRecordInYear"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            sqlPar = sqlCmd.Parameters.Add("@Year", Val(Year))
            sqlPar = sqlCmd.Parameters.Add("@CompanyId", Val(CompanyId))

            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            CheckRecordInYear = DS
            DisposeConnect()
            Exit Function

        Catch exp As Exception
            Throw

        Finally
            sqlTran = Nothing
            sqlCmd = Nothing
            sqlPar = Nothing
            Call DisposeConnect()
        End Try
    End Function
#End Region
#End Region 'Woven Order

#Region "Image"


    ''' <summary>
    ''' Image Retrive
    ''' </summary>

    <WebMethod(Description:="Image Retrive")> _
  Public Function ImageRetrive(ByVal ImageId As Integer) As DataSet

        ' Fills the shared DS from Sh_ImageReturn for one image id and returns it. DisposeConnect
        ' is called separately on the success path and in the handler, because there is no
        ' Finally.
        Dim sqlCmd As SqlCommand 'Sql Command
        Dim sqlPar As SqlParameter = New SqlParameter 'Sql Parameter
        DS = New DataSet

        ''''''function code begins
        '' connect to database
        MakeConnect()
        Try

            sqlCmd = New SqlCommand
            sqlPar = New SqlParameter

            With sqlCmd
                .Connection = SqlCon
                .CommandText = "Sh_ImageReturn"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            sqlPar = sqlCmd.Parameters.Add("@ImageId", Val(ImageId))

            'adaptor object points to the sqlCom

            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)

            DisposeConnect()

            Return DS

        Catch exp As Exception
            DisposeConnect()
            Throw

        End Try
        '' functional code ends

    End Function
    ''' <summary>
    ''' Sends the image bytes, the id and the comment document's markup to Sh_SaveImage without a
    ''' transaction. It returns an empty string on success and "Error : " plus the message on
    ''' failure, so callers test for the empty string.
    ''' </summary>
    <WebMethod(Description:="Image Save")> _
 Public Function ImageSave(ByVal CommentsDoc As System.Xml.XmlDocument, ByVal ImageId As Integer, ByVal Image() As Byte) As String
        'Open Connection 
        MakeConnect()

        'Source
        Try
            'Set Command
            Dim cmdSave As New SqlCommand
            With cmdSave
                .Connection = SqlCon
                .CommandText = "Sh_SaveImage"
                .CommandType = CommandType.StoredProcedure
                ' Parameters.Add with a value infers each SQL type from the .NET type: Integer
                ' maps to int, Byte() to varbinary, and String to nvarchar.
                .Parameters.Add("@ImageId", ImageId)
                .Parameters.Add("@Image", Image)
                .Parameters.Add("@CommentDoc", CommentsDoc.InnerXml)
                .ExecuteNonQuery()
            End With

            'Close and Done
            DisposeConnect()
            Return ""
        Catch exp As Exception
            DisposeConnect()
            Return ("Error : " & exp.Message)
        End Try
    End Function
    <WebMethod(Description:="Image Save")> _
    Public Function ImageIdSave(ByVal ImageId As Integer, ByVal Image() As Byte) As String

        ' Saves image bytes through PImageSave and returns the id the procedure leaves in
        ' @ImageId. It uses its own local transaction sTran rather than the shared sqlTran, so it
        ' does not touch the shared one.
        Dim sqlCmd As SqlCommand 'Sql Command
        Dim sqlPar As SqlParameter = New SqlParameter 'Sql Parameter
        Dim dsImage As New DataSet
        Dim result As String
        ' This local variable is named Val, so inside this method it hides the Val function used
        ' elsewhere in the class.
        Dim Val As Integer
        Dim x As Integer
        ''''''function code begins
        Dim sTran As SqlTransaction
        Dim Str As New SqlParameter

        Try
            MakeConnect()
            ''begin transaction

            sTran = SqlCon.BeginTransaction()
            sqlCmd = New SqlCommand
            sqlPar = New SqlParameter
            With sqlCmd

                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "PImageSave"
                .Transaction = sTran
            End With



            sqlPar = sqlCmd.Parameters.Add("@Image", Image)
            sqlPar = sqlCmd.Parameters.Add("@ImageId", ImageId)
            ' sqlPar now refers to @ImageId, the last parameter added, so the direction and type
            ' change apply to it and not to @Image.
            sqlPar.Direction = ParameterDirection.InputOutput
            sqlPar.SqlDbType = SqlDbType.Int

            sqlCmd.ExecuteNonQuery()
            ' Worked example: if 0 is sent and the procedure writes 31 into @ImageId, the method
            ' returns "31". If the procedure leaves the parameter unchanged, the id that was
            ' passed in comes back.
            Val = sqlPar.Value
            result = CStr(Val)
            sTran.Commit()
            result = CStr(Val)

            '' functional code ends
        Catch exp As Exception
            ' sTran is still Nothing when MakeConnect or BeginTransaction failed, so rollback is
            ' attempted only if a transaction was actually started.
            If sTran IsNot Nothing Then sTran.Rollback()
            result = exp.Message
            '' if error, then rollback the transaction

        Finally
            Call DisposeConnect()
        End Try
        ' A single return point yields either the numeric id as text or an exception message.
        ' Callers must tell the two apart by their content.
        Return (result)

    End Function

#End Region ' Image 


End Class
