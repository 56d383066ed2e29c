Imports System.Web.Mail
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.HttpContext
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.ComponentModel
Imports System.Xml

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "ProcessMst Save"


    ''' <summary>
    ''' Inserts or updates one process master record from the first row of table "tblProcessMst",
    ''' inside a transaction. Returns Nothing on success, or the bare exception message after a
    ''' rollback.
    ''' </summary>
    <WebMethod()> _
    Public Function ProcessMstSave(ByVal xmlDoc As XmlDocument) As String

        Dim SqlPar As New SqlParameter
        Dim SqlCmd As SqlCommand
        Dim ProcessDs As New DataSet("ProcessDs")
        Dim pProcid As Long
        ' The conversion runs before the Try, so a conversion failure reaches the caller as an
        ' exception.
        ProcessDs = cnvtToDs(xmlDoc)
        Try
            MakeConnect()

            sqlTran = SqlCon.BeginTransaction

            ' With no tables, the transaction is committed with no work done and Nothing is
            ' returned.
            If ProcessDs.Tables.Count <> 0 Then

                SqlCmd = New SqlCommand
                SqlPar = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "zProcessMst"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran

                    ' The table is looked up by name. If the data set has tables but none named
                    ' "tblProcessMst", Tables returns Nothing and the Rows access throws; the
                    ' handler then rolls back and returns the message.
                    With ProcessDs.Tables("tblProcessMst").Rows(0)

                        SqlPar = SqlCmd.Parameters.Add("@ProcessId", Val(.Item("ProcessId")))

                        SqlPar = SqlCmd.Parameters.Add("@Process", Trim(.Item("Process")))
                        SqlPar = SqlCmd.Parameters.Add("@ShCode", Trim(.Item("ShCode")))
                        ' Type, JobWork, PoApp and GarmentType are passed as raw column values
                        ' without Trim or Val, so each value's .NET type decides the SQL type its
                        ' parameter gets.
                        SqlPar = SqlCmd.Parameters.Add("@Type", .Item("Type"))
                        SqlPar = SqlCmd.Parameters.Add("@JobWork", .Item("JobWork"))
                        SqlPar = SqlCmd.Parameters.Add("@POAllow", Val(.Item("POAllow")))
                        SqlPar = SqlCmd.Parameters.Add("@RecAllow", Val(.Item("RecAllow")))
                        SqlPar = SqlCmd.Parameters.Add("@IssueAllow", Val(.Item("IssueAllow")))
                        SqlPar = SqlCmd.Parameters.Add("@SpecName", Trim(.Item("SpecName")))
                        SqlPar = SqlCmd.Parameters.Add("@PoName", Trim(.Item("PoName")))
                        SqlPar = SqlCmd.Parameters.Add("@RecName", Trim(.Item("RecName")))
                        SqlPar = SqlCmd.Parameters.Add("@RetName", Trim(.Item("RetName")))
                        SqlPar = SqlCmd.Parameters.Add("@QcName", Trim(.Item("QcName")))
                        SqlPar = SqlCmd.Parameters.Add("@IssName", Trim(.Item("IssName")))
                        SqlPar = SqlCmd.Parameters.Add("@PoApp", .Item("PoApp"))
                        SqlPar = SqlCmd.Parameters.Add("@GarmentType", .Item("GarmentType"))
                        SqlPar = SqlCmd.Parameters.Add("@OpType ", Trim(.Item("OpType")))

                        ' The key and the operation are sent only as inputs, and nothing is read
                        ' back, so a caller saving a new process does not learn its id from this
                        ' call.
                        SqlCmd.ExecuteNonQuery()
                    End With
                End With

            End If

            sqlTran.Commit()

        Catch ex As Exception

            sqlTran.Rollback()

            Return ex.Message

        Finally
            ' Resetting the class-level sqlTran in Finally stops the next method that uses the
            ' field from picking up a finished transaction.
            sqlTran = Nothing
            SqlPar = Nothing
            SqlCmd = Nothing
            DisposeConnect()

        End Try

    End Function


#End Region

#Region "Trim Master Save"
    <WebMethod(Description:="Trim Save")> _
    Public Function bTrimSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlPar As New SqlParameter
        Dim sqlcmd As SqlCommand
        Dim DS As DataSet
        Dim trimid As Integer
        ' techPar is kept separate from SqlPar so that it still refers to the @TrimID parameter
        ' after all the other parameters have been added.
        Dim techPar As SqlParameter = New SqlParameter()

        DS = New DataSet()
        DS = cnvtToDs(xmlDoc)
        Dim pTrimId As Long
        Try

            MakeConnect()

            sqlTran = SqlCon.BeginTransaction
            If DS.Tables.Count <> 0 Then
                sqlcmd = New SqlCommand
                SqlPar = New SqlParameter
                With sqlcmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "BTrimSave"
                    .Transaction = sqlTran
                    With DS.Tables(0).Rows(0)
                        SqlPar = sqlcmd.Parameters.Add("@Optype", Trim(.Item("Optype")))
                        SqlPar = sqlcmd.Parameters.Add("@Typeid", Val(.Item("Typeid")))
                        SqlPar = sqlcmd.Parameters.Add("@ContentId", Val(.Item("ContentId")))
                        SqlPar = sqlcmd.Parameters.Add("@ItemCode", Trim(.Item("ItemCode")))
                        SqlPar = sqlcmd.Parameters.Add("@UserCode", Trim(.Item("UserCode")))
                        SqlPar = sqlcmd.Parameters.Add("@ItemDesc", Trim(.Item("ItemDesc")))
                        SqlPar = sqlcmd.Parameters.Add("@ItSize", Trim(.Item("ItSize")))
                        SqlPar = sqlcmd.Parameters.Add("@ItColor", Trim(.Item("ItColor")))
                        SqlPar = sqlcmd.Parameters.Add("@ItStyle", Trim(.Item("ItStyle")))
                        SqlPar = sqlcmd.Parameters.Add("@ItemType", Trim(.Item("ItemType")))
                        SqlPar = sqlcmd.Parameters.Add("@Unit", Trim(.Item("Unit")))
                        SqlPar = sqlcmd.Parameters.Add("@SecUnit", Trim(.Item("SecUnit")))
                        SqlPar = sqlcmd.Parameters.Add("@ConvCalc", Val(.Item("ConvCalc")))
                        SqlPar = sqlcmd.Parameters.Add("@StockReq", Trim(.Item("StockReq")))
                        SqlPar = sqlcmd.Parameters.Add("@Rate", Val(.Item("Rate")))
                        SqlPar = sqlcmd.Parameters.Add("@OpStock", Val(.Item("OpStock")))
                        SqlPar = sqlcmd.Parameters.Add("@OpStockA", Val(.Item("OpStockA")))
                        SqlPar = sqlcmd.Parameters.Add("@OpStockB", Val(.Item("OpStockB")))
                        SqlPar = sqlcmd.Parameters.Add("@StockQty", Val(.Item("StockQty")))
                        SqlPar = sqlcmd.Parameters.Add("@Active", Trim(.Item("Active")))
                        SqlPar = sqlcmd.Parameters.Add("@UOMID", Val(.Item("UOMID")))
                        SqlPar = sqlcmd.Parameters.Add("@RateUOMID", Val(.Item("RateUOMID")))
                        SqlPar = sqlcmd.Parameters.Add("@CatId", Val(.Item("CatId")))
                        SqlPar = sqlcmd.Parameters.Add("@Currency", Trim(.Item("Currency")))

                        With techPar
                            .ParameterName = "@TrimID"
                            ' The id is sent as trimmed text and converted to Int when the command
                            ' runs, because SqlDbType is set to Int.
                            .Value = Trim(DS.Tables(0).Rows(0).Item("trimid"))
                            .Direction = ParameterDirection.InputOutput
                            .SqlDbType = SqlDbType.Int
                        End With
                        ' Add returns the same object it was given, so techPar can still read the
                        ' procedure's output after execution.
                        techPar = sqlcmd.Parameters.Add(techPar)
                        sqlcmd.ExecuteNonQuery()
                        ' For example, if the row's trimid is 0 and the procedure leaves 58 in
                        ' @TrimID, techPar.Value becomes 58 and "58" is returned.
                        trimid = techPar.Value
                        ' The commit sits inside the Tables.Count check, so with zero tables no
                        ' commit runs and trimid stays 0, which is returned as "0".
                        sqlTran.Commit()
                    End With
                End With
            End If
            ' The Integer trimid is converted to String for the String return.
            Return trimid
        Catch ex As Exception
            sqlTran.Rollback()
            Return ex.Message
        Finally
            sqlTran = Nothing
            sqlcmd = Nothing
            SqlPar = Nothing
            DisposeConnect()
        End Try


    End Function


#End Region

#Region "To Get Trim Details"

    ''' <summary>
    ''' Returns the trim details that procedure bTrimDet produces for one id, as XML. Exceptions are
    ''' rethrown with their original stack trace, and the connection is released in Finally.
    ''' </summary>
    <WebMethod(Description:="Trim Details To Get")> _
        Public Function TrimMstRet(ByVal lngTrimid As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlPar As New SqlParameter
        ' DS and SqlDataAdap are class-level fields shared with other methods, and each call
        ' replaces them.
        DS = New DataSet()

        ' MakeConnect is outside the Try, so a connect failure bypasses the Finally and its
        ' DisposeConnect.
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlPar = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "bTrimDet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPar = SqlCmd.Parameters.Add("@TrimId", Val(lngTrimid))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)

            SqlDataAdap.Fill(DS)
            Dim XMlDoc As New XmlDocument
            XMlDoc = GetXMLDoc(DS)
            Return XMlDoc

        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function
#End Region

#Region "Buyer Log Save"
    ''' <summary>
    ''' Saves each row of table "LogSave" through kBuyerLogSave in one transaction, linking buyers
    ''' to users. Returns Nothing on success, or the SQL error message followed by "~" after a
    ''' rollback.
    ''' </summary>
    <WebMethod(Description:="BuyerLog Save")> _
    Public Function BuyerLogSave(ByVal xmlDoc As System.Xml.XmlDocument, ByVal GetFilePathName As String) As String
        Dim SqlPar As New SqlParameter
        Dim SqlCmd As SqlCommand
        Dim i, k, c, icnt As Integer
        Dim ln, mbytes, lngRetID As Long
        Dim BuyerLog As New DataSet("logMst")
        Dim lngLogId As Integer
        Dim BuyerCommand As SqlParameter


        ' The converted data set must contain a table named "LogSave". Otherwise the Rows access
        ' below throws NullReferenceException, which escapes because only SqlException is caught.
        BuyerLog = RetDataSet(xmlDoc)

        Try

            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            ' An empty LogSave table skips the loop and commits an empty transaction.
            If BuyerLog.Tables("LogSave").Rows.Count <> 0 Then
                With BuyerLog.Tables("LogSave")
                    For k = 0 To .Rows.Count - 1 'for each row in details
                        'Save Details
                        SqlCmd = New SqlCommand
                        SqlPar = New SqlParameter
                        With SqlCmd
                            .Connection = SqlCon
                            .CommandText = "kBuyerLogSave"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran

                        End With

                        SqlPar = SqlCmd.Parameters.Add("@BuyerID", Val(.Rows(k).Item("BuyerID")))
                        SqlPar = SqlCmd.Parameters.Add("@UserID", Val(.Rows(k).Item("UserID")))
                        SqlPar = SqlCmd.Parameters.Add("@SLNO", Val(.Rows(k).Item("SLNO")))
                        ' OpType is read per row, so one call can mix operations across rows,
                        ' unlike the PI saves, where one header OpType applies to every line.
                        SqlPar = SqlCmd.Parameters.Add("@OpType", Trim(.Rows(k).Item("OpType")))
                        ' A SqlException from any row rolls back every row already saved in this
                        ' call.
                        SqlCmd.ExecuteNonQuery()
                    Next
                End With
            End If

            sqlTran.Commit()
        Catch sqlExp As SqlException
            sqlTran.Rollback()
            ' Only SqlException is caught. Other errors, such as a missing column, propagate to
            ' the caller, while Finally still clears sqlTran and releases the connection.
            Return sqlExp.Message & "~"
        Finally
            sqlTran = Nothing
            SqlCmd = Nothing
            SqlPar = Nothing
            DisposeConnect()

        End Try
    End Function
#End Region

#Region "To Get Buyer Log Details"

    ''' <summary>
    ''' Lists every buyer with BuyerControl set to 1 if tblBuyerLog links it to the user and 0
    ''' otherwise. The result is returned as XML in a table named tblBuyerDtl, ordered by buyer
    ''' name.
    ''' </summary>
    <WebMethod(Description:="Buyer Log Details To Get")> _
        Public Function BuyerRet(ByVal lngUserID As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlPar As New SqlParameter
        DS = New DataSet()

        MakeConnect()

        Dim strsql As String
        Try


            ' The first half of the Union takes buyers with no log row for the user, and the
            ' second half takes those with one. For example, with buyers A and B and a log row
            ' linking user 5 to A, user 5 gets A with 1 and B with 0. Union also collapses
            ' duplicate log rows for the same buyer. A NULL BuyerId among the user's log rows
            ' makes NOT IN match nothing, which empties the first half.
            strsql = " Select 0 as BuyerControl, BuyerId, Buyer,ShCode " & _
                       " from tblBuyerMst " & _
                       " where BuyerId Not In (" & _
                       " Select BuyerId From tblBuyerlog where UserId =" & lngUserID & ")" & _
                       " Union " & _
                       " Select 1 as BuyerControl, C.Buyerid , B.Buyer,B.ShCode" & _
                       " From tblBuyerMst B, tblBuyerLOg C " & _
                        " where B.BuyerId = C.BuyerId And UserId = " & lngUserID & " Order by Buyer "

            ' The adapter runs its query on SqlCon directly, with no command object or transaction
            ' involved.
            SqlDataAdap = New SqlDataAdapter(strsql, SqlCon)

            SqlDataAdap.Fill(DS, "tblBuyerDtl")
            Dim XMlDoc As New XmlDocument
            XMlDoc = GetXMLDoc(DS)
            Return XMlDoc

        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function

#End Region

#Region "Purchase Terms And Condition Save"

    ''' <summary>
    ''' Replaces the terms and conditions for one company and IndType through kTermsAndCond in one
    ''' transaction. A single Delete call clears the old list, then one Save call per row writes the
    ''' new one. Returns Nothing on success, or the SQL error message with "~" after a rollback.
    ''' </summary>
    <WebMethod(Description:="Terms And Conditions")> _
        Public Function PurTC(ByVal xmlDoc As System.Xml.XmlDocument) As String

        Dim i, k, c, icnt As Integer
        Dim ln, mbytes, lngRetID As Long
        Dim BuyerCommand As SqlParameter
        Dim SqlPar As New SqlParameter
        Dim SqlCmd As SqlCommand
        Dim DS As New DataSet("tblTermsAndCond")

        DS = RetDataSet(xmlDoc)

        ' MakeConnect is outside the Try, so a connect failure does not reach the Finally and its
        ' DisposeConnect.
        MakeConnect()
        Try
            sqlTran = SqlCon.BeginTransaction
            SqlCmd = New SqlCommand
            SqlPar = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kTermsAndCond"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran

            End With
            '**DELETING Details
            SqlPar = SqlCmd.Parameters.Add("@Description", Trim(""))
            ' The delete call sends empty strings for Description and Ind and 0 for SLNO; only the
            ' first row's IndType and CompanyID select what is removed.
            SqlPar = SqlCmd.Parameters.Add("@Ind", Trim(""))
            ' Rows(0) is read before the Count check, so an empty table throws
            ' IndexOutOfRangeException here. That is not a SqlException, so it leaves the method
            ' without a rollback.
            SqlPar = SqlCmd.Parameters.Add("@IndType", Trim(DS.Tables("tblTermsAndCond").Rows(0).Item("IndType")))
            SqlPar = SqlCmd.Parameters.Add("@SLNO", Val(0))
            SqlPar = SqlCmd.Parameters.Add("@CompanyID", Val(DS.Tables("tblTermsAndCond").Rows(0).Item("CompanyID")))
            SqlPar = SqlCmd.Parameters.Add("@OpType", "Delete")
            SqlCmd.ExecuteNonQuery()
            ' A NullReferenceException during the row loop is swallowed and execution still
            ' reaches Commit, keeping the delete and whichever rows were saved before it.
            Try
                If DS.Tables("tblTermsAndCond").Rows.Count <> 0 Then
                    With DS.Tables("tblTermsAndCond")
                        For k = 0 To .Rows.Count - 1 'for each row in details
                            'Save Details
                            SqlCmd = New SqlCommand
                            SqlPar = New SqlParameter

                            With SqlCmd
                                .Connection = SqlCon
                                .CommandText = "kTermsAndCond"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran

                            End With
                            SqlPar = SqlCmd.Parameters.Add("@Description", Trim(.Rows(k).Item("Description")))
                            SqlPar = SqlCmd.Parameters.Add("@Ind", Trim(.Rows(k).Item("IND")))
                            ' Each row supplies its own IndType and CompanyID, so rows for another
                            ' company or type are saved even though only the first row's pair was
                            ' deleted.
                            SqlPar = SqlCmd.Parameters.Add("@IndType", Trim(.Rows(k).Item("INDType")))
                            SqlPar = SqlCmd.Parameters.Add("@SLNO", Val(.Rows(k).Item("SLNO")))
                            SqlPar = SqlCmd.Parameters.Add("@CompanyID", Val(.Rows(k).Item("CompanyID")))
                            SqlPar = SqlCmd.Parameters.Add("@OpType", "Save")
                            SqlCmd.ExecuteNonQuery()
                        Next
                    End With
                End If

            Catch ex As NullReferenceException

            End Try
            ' The commit covers the delete and all the saves together, so a SqlException in any of
            ' them undoes the delete as well.
            sqlTran.Commit()
        Catch sqlExp As SqlException
            sqlTran.Rollback()
            Return sqlExp.Message & "~"
        Finally
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function


#End Region

#Region "To Get Terms and Conditions Details"
    ''' <summary>
    ''' Returns the terms and conditions for one company and IndType from KTCRET as XML. Exceptions
    ''' are rethrown, and the connection is released in Finally.
    ''' </summary>
    <WebMethod(Description:="Retrieve Terms And conditions")> _
        Public Function TCRet(ByVal lngCompID As Integer, ByVal Type As String) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlPar As New SqlParameter
        DS = New DataSet()

        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlPar = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "KTCRET"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPar = SqlCmd.Parameters.Add("@CompanyID", Val(lngCompID))
            ' Trim strips surrounding spaces, so " PO " is sent as "PO".
            SqlPar = SqlCmd.Parameters.Add("@IndType", Trim(Type))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim XMlDoc As New XmlDocument
            XMlDoc = GetXMLDoc(DS)
            Return XMlDoc

        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

#End Region

#Region "Tax Master save"
    ''' <summary>
    ''' Inserts or updates one tax master record from the first row of table "tblTaxMst" in a
    ''' transaction. Returns Nothing on success, or the bare SQL error message after a rollback.
    ''' </summary>
    <WebMethod(Description:="Tax Master Save")> _
    Public Function TaxSave(ByVal xmlDoc As System.Xml.XmlDocument) As String

        Dim SqlPar As New SqlParameter
        Dim SqlCmd As SqlCommand
        Dim DS As New DataSet()
        DS = RetDataSet(xmlDoc)

        Try


            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            ' A data set with no tables commits an empty transaction. One that has tables but no
            ' "tblTaxMst" throws NullReferenceException, which is not caught here.
            If DS.Tables.Count <> 0 Then

                SqlCmd = New SqlCommand
                SqlPar = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "rTaxMstSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran

                    With DS.Tables("tblTaxMst").Rows(0)
                        SqlPar = SqlCmd.Parameters.Add("@TaxId", Val(.Item("TaxId")))
                        ' Val reads only the leading number, so "12.5%" is sent as 12.5 and an
                        ' empty percentage as 0.
                        SqlPar = SqlCmd.Parameters.Add("@TaxPer", Val(.Item("TaxPer")))
                        SqlPar = SqlCmd.Parameters.Add("@SurPer", Val(.Item("SurPer")))
                        SqlPar = SqlCmd.Parameters.Add("@TaxName", Trim(.Item("TaxName")))
                        SqlPar = SqlCmd.Parameters.Add("@SubTaxName", Trim(.Item("SubTaxName")))
                        SqlPar = SqlCmd.Parameters.Add("@SubType", Trim(.Item("SubType")))
                        SqlPar = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))

                        ' No id is read back, so a caller adding a tax does not learn its TaxId
                        ' from this call.
                        SqlCmd.ExecuteNonQuery()
                    End With
                End With

            End If
            sqlTran.Commit()
        Catch sqlExp As SqlException
            sqlTran.Rollback()
            Return sqlExp.Message

        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            SqlPar = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "Tax Delete"

    ''' <summary>
    ''' Deletes one tax by id through rTaxMstDel in a transaction. Returns Nothing on success, or
    ''' the SQL error message after a rollback.
    ''' </summary>
    <WebMethod(Description:="Tax Delete")> _
        Public Function TaxMstDel(ByVal intTaxId As Integer) As String
        Dim SqlPar As New SqlParameter
        Dim SqlCmd As SqlCommand
        Dim SqlTrans As SqlTransaction
        Try

            MakeConnect()
            ' The transaction is held in the class-level sqlTran, the same field that every other
            ' save method here sets and clears.
            sqlTran = SqlCon.BeginTransaction
            SqlCmd = New SqlCommand
            SqlPar = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rTaxMstDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            SqlPar = SqlCmd.Parameters.Add("@TaxId", Val(intTaxId))

            ' Building the adapter only replaces the class-level SqlDataAdap field; the delete
            ' itself runs through the ExecuteNonQuery call that follows.
            Me.SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch sqlExp As SqlException
            sqlTran.Rollback()
            Return sqlExp.Message
        Finally
            sqlTran = Nothing
            SqlPar = Nothing
            SqlCmd = Nothing
            DisposeConnect()
        End Try

    End Function
#End Region

#Region "Sales Process Enquiry Wise Delete"
    ''' <summary>
    ''' Runs rEnqDel for one enquiry number in a transaction. Returns Nothing on success, or the SQL
    ''' error message after a rollback.
    ''' </summary>
    <WebMethod(Description:="Enquiry Delete")> _
        Public Function EnquiryDelete(ByVal lngEnqNo As Long) As String
        Dim SqlPar As New SqlParameter
        Dim SqlCmd As SqlCommand
        Try

            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            SqlCmd = New SqlCommand
            SqlPar = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rEnqDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            ' Only SqlException is caught; any other error propagates, while Finally still clears
            ' sqlTran and releases the connection.
            SqlPar = SqlCmd.Parameters.Add("@EnqNo", Val(lngEnqNo))

            Me.SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch sqlExp As SqlException
            sqlTran.Rollback()
            Return sqlExp.Message

        Finally

            SqlPar = Nothing
            SqlCmd = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try

    End Function
#End Region


End Class
