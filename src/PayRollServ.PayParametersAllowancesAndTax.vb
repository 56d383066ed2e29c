Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Xml

Partial Public Class PayRollServ
    Inherits System.Web.Services.WebService

#Region "PayTax Deletion"
    ''' <summary>
    ''' Deletes each holiday listed in the "Tbldel" table of the posted document inside one
    ''' transaction. Either every HolidayId is removed or, on a SqlException, none is. Returns
    ''' Nothing when everything commits and the server's error message when it rolls back.
    ''' </summary>
    <WebMethod(Description:="PayHoliday Delete")> _
    Function PayHolidayDelete(ByVal XmlDoc As XmlDocument) As String
        Dim Str As String
        Dim MyDataSet As New DataSet("DSdel")
        Dim DT As Data.DataTable
        Dim Sqlcmd As New SqlCommand
        ' The DataSet returned by RetDataSet replaces the empty "DSdel" DataSet created above, so
        ' the tables read below come only from the parsed document.
        MyDataSet = RetDataSet(XmlDoc)
        Try
            ' BeginTransaction on SqlCon needs an open connection, which is why it follows
            ' MakeConnect. The transaction is held in the shared sqlTran field rather than in a
            ' local.
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            With Sqlcmd
                .Connection = Sqlcon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayHolidayDelete"
                .Transaction = sqlTran
            End With
            Dim Param As SqlClient.SqlParameter
            Dim I As Integer
            ' The document must carry a table named "Tbldel" with a HolidayId column. If that
            ' table is absent, DT is Nothing and the loop raises a NullReferenceException, which
            ' this method's Catch does not handle.
            DT = MyDataSet.Tables("Tbldel")
            For I = 0 To DT.Rows.Count - 1
                ' Val parses the leading number of the cell text and returns a Double, so "17"
                ' gives 17.0. The parameter type is then inferred from that Double rather than set
                ' explicitly.
                Param = Sqlcmd.Parameters.Add("@HolidayId", Val(DT.Rows(I)("HolidayId")))
                Sqlcmd.ExecuteNonQuery()
                ' Clearing after each execute lets the same command be reused for the next row.
                ' Without it, the next row's @HolidayId would be added alongside the previous one.
                Sqlcmd.Parameters.Clear()
            Next
            DT = Nothing
            ' Commit runs only after every row succeeded. A SqlException on any row jumps to the
            ' Catch, which rolls back the earlier deletes as well.
            sqlTran.Commit()
        Catch Sqler As SqlException
            sqlTran.Rollback()
            Str = Sqler.Message
        Finally
            DisposeConnect()
            Sqlcmd = Nothing
        End Try
        Return Str
    End Function

#End Region


#Region " Tax Save "
    ''' <summary>
    ''' Saves one tax master header through HPayTaxMstSave and then its slab rows through
    ''' KPayTaxDTl, all in one transaction. The header's new or existing TaxID ties the slab rows to
    ''' it. Returns Nothing on success and the SqlException message after a rollback.
    ''' </summary>
    <WebMethod(Description:="Report Master Save")> _
    Function PayTaxSave(ByVal XmlDoc As XmlDocument) As String
        Dim MyDataSet As New DataSet()
        Dim DCTax As SqlClient.SqlParameter
        Dim Sqlcmd As New SqlCommand
        Dim TaxId As Integer
        DCTax = New SqlClient.SqlParameter
        MyDataSet = RetDataSet(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            With Sqlcmd
                .Connection = sqlcon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayTaxMstSave"
                .Transaction = sqlTran
            End With
            Dim DR As DataRow
            ' Only the first row of the first table is treated as the header; any further rows in
            ' that table are ignored.
            DR = MyDataSet.Tables(0).Rows(0)
            DCTax = Sqlcmd.Parameters.Add("@OpType", Trim(DR("OpType")))
            DCTax = Sqlcmd.Parameters.Add("@TaxCode", Trim(DR("TaxCode")))
            DCTax = Sqlcmd.Parameters.Add("@TaxDesc", Trim(DR("TaxDesc")))
            ' @TaxID is switched to InputOutput Int after being added, so the stored procedure can
            ' write the generated id back into this same parameter object.
            DCTax = Sqlcmd.Parameters.Add("@TaxID", Val(DR("TaxID")))
            DCTax.Direction = ParameterDirection.InputOutput
            DCTax.SqlDbType = SqlDbType.Int
            Sqlcmd.ExecuteNonQuery()
            ' Worked case: OpType "New" with TaxID "0" sends 0, the procedure writes back, say,
            ' 31, and TaxId becomes 31. For any other OpType, such as TaxID "12", the input value
            ' 12 is kept and the output is ignored.
            If Trim(DR("OpType")) = "New" Then
                TaxId = DCTax.Value
            Else
                TaxId = Val(DR("TaxID"))
            End If
            DR = Nothing
            Dim DT1 As DataTable
            Dim I As Integer
            Try
                ' If the document has no "tblTaxDtl" table, Tables returns Nothing and the Rows
                ' access throws NullReferenceException. The empty Catch below absorbs it, so the
                ' header save still commits without slab rows.
                If MyDataSet.Tables("tblTaxDtl").Rows.Count <> 0 Then
                    DT1 = MyDataSet.Tables("tblTaxDtl")
                    For I = 0 To DT1.Rows.Count - 1
                        ' A fresh command is built for each slab row, so no Parameters.Clear is
                        ' needed. Each one is bound to the same connection and transaction as the
                        ' header.
                        Sqlcmd = New SqlCommand
                        DCTax = New SqlClient.SqlParameter
                        With Sqlcmd
                            .Connection = sqlcon
                            .CommandText = "KPayTaxDTl"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With
                        ' Every slab row is linked to the TaxId resolved above, not to any TaxID
                        ' column in the detail table.
                        DCTax = Sqlcmd.Parameters.Add("@TaxID", Val(TaxId))
                        DCTax = Sqlcmd.Parameters.Add("@UpperAmt", Val(DT1.Rows(I)("UpperAmt")))
                        DCTax = Sqlcmd.Parameters.Add("@LowerAmt", Val(DT1.Rows(I)("LowerAmt")))
                        DCTax = Sqlcmd.Parameters.Add("@Val", Val(DT1.Rows(I)("Val")))
                        DCTax = Sqlcmd.Parameters.Add("@SLNO", Val(DT1.Rows(I)("SLNO")))
                        DCTax = Sqlcmd.Parameters.Add("@OpType", Trim(DT1.Rows(I)("OpType")))
                        Sqlcmd.ExecuteNonQuery()
                    Next
                    DT1 = Nothing
                End If
            Catch nullExp As NullReferenceException
            End Try
            sqlTran.Commit()
        Catch Sqler As SqlException
            sqlTran.Rollback()
            PayTaxSave = Sqler.Message
        Finally
            DisposeConnect()
            Sqlcmd = Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Deletes a single tax master by id through HPayTaxDelete inside its own transaction. Returns
    ''' Nothing after a commit and the SqlException message after a rollback.
    ''' </summary>
    <WebMethod(Description:="PayMaster Delete")> _
  Function PayTaxDelete(ByVal TaxId As Integer) As String
        Dim Str As String
        Dim Sqlcmd As New SqlCommand
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            Dim Param As SqlClient.SqlParameter
            With Sqlcmd
                .Connection = Sqlcon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayTaxDelete"
                .Transaction = sqlTran
            End With
            Param = New SqlClient.SqlParameter
            ' Val returns a Double, so an Integer id of 5 is sent as 5.0 with an inferred
            ' parameter type.
            Param = Sqlcmd.Parameters.Add("@TaxId", Val(TaxId))
            Sqlcmd.ExecuteNonQuery()
            Sqlcmd.Parameters.Clear()
            sqlTran.Commit()
        Catch Sqler As sqlException
            sqlTran.Rollback()
            Str = Sqler.Message
        Finally
            DisposeConnect()
            Sqlcmd = Nothing
        End Try
        Return Str
    End Function

    ''' <summary>
    ''' Writes shift-to-employee assignment rows from the first table of the document through
    ''' ApayShiftEmpDtlSaveorEdit, one call per row, all in one transaction. Returns Nothing on
    ''' success and the SqlException message after a rollback.
    ''' </summary>
    <WebMethod(Description:="Shift Mapping To Employee ")> _
    Function APaySftSave(ByVal XmlDoc As XmlDocument) As String
        Dim Str As String
        Dim MyDataSet As New DataSet()
        Dim Sqlcmd As New SqlCommand
        Dim DP As SqlClient.SqlParameter
        MyDataSet = RetDataSet(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            With Sqlcmd
                .Connection = sqlcon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "ApayShiftEmpDtlSaveorEdit"

                .Transaction = sqlTran
            End With
            Dim I As Integer
            Dim DT As DataTable
            ' The first table is taken by position, so its name in the document does not matter.
            ' It must, however, have the EmpId, sftId, SftDt, ColSlno and SlNo columns.
            DT = MyDataSet.Tables(0)
            For I = 0 To DT.Rows.Count - 1
                DP = New SqlClient.SqlParameter
                DP = Sqlcmd.Parameters.Add("@EmpId", Val(DT.Rows(I)("EmpId")))
                DP = Sqlcmd.Parameters.Add("@sftId", Val(DT.Rows(I)("sftId")))
                ' SftDt is passed as trimmed text, so any date conversion is left to SQL Server.
                DP = Sqlcmd.Parameters.Add("@SftDt", Trim(DT.Rows(I)("SftDt")))
                DP = Sqlcmd.Parameters.Add("@ColSlno", Val(DT.Rows(I)("ColSlno")))
                DP = Sqlcmd.Parameters.Add("@SlNo", Val(DT.Rows(I)("SlNo")))
                Sqlcmd.ExecuteNonQuery()
                Sqlcmd.Parameters.Clear()
            Next
            DT = Nothing
            sqlTran.Commit()
        Catch Sqler As SqlException
            sqlTran.Rollback()
            Str = Sqler.Message
        Finally
            DisposeConnect()
            Sqlcmd = Nothing
        End Try
        Return Str
    End Function
#Region "Pay Period "
    ''' <summary>
    ''' Saves pay parameters in two stages inside one transaction. Every row of "TblHdr" goes
    ''' through HPayParHdrSave; then, when the document holds more than one table, every row of
    ''' "TblBonus" goes through HPayParBonusSave. Returns Nothing on success and the SqlException
    ''' message after rolling back both stages.
    ''' </summary>
    <WebMethod(Description:="PayPeriod Save")> _
    Function PayParamterSave(ByVal XmlDoc As XmlDocument) As String
        Dim Sqlcmd As New SqlCommand
        Dim MyDataSet As New DataSet()
        Dim DP As sqlClient.SqlParameter
        Dim I As Integer
        Dim DT As DataTable
        MyDataSet = RetDataSet(XmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            With Sqlcmd
                .Connection = sqlcon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayParHdrSave"
                .Transaction = sqlTran
            End With
            DT = MyDataSet.Tables("TblHdr")
            For I = 0 To DT.Rows.Count - 1
                DP = New SqlClient.SqlParameter
                ' Numeric fields go through Val, so blank or non-numeric text becomes 0. Flag and
                ' percentage fields go through Trim and are sent as strings.
                DP = Sqlcmd.Parameters.Add("@CompanyId", Val(DT.Rows(I)("CompanyId")))
                DP = Sqlcmd.Parameters.Add("@PFCalc", Trim(DT.Rows(I)("PFCalc")))
                DP = Sqlcmd.Parameters.Add("@ESICalc", Trim(DT.Rows(I)("ESICalc")))
                DP = Sqlcmd.Parameters.Add("@OTCalc", Trim(DT.Rows(I)("OTCalc")))
                DP = Sqlcmd.Parameters.Add("@BonusCalc", Trim(DT.Rows(I)("BonusCalc")))
                DP = Sqlcmd.Parameters.Add("@PayBy", Trim(DT.Rows(I)("PayBy")))
                DP = Sqlcmd.Parameters.Add("@PayDays", Val(DT.Rows(I)("PayDays")))
                DP = Sqlcmd.Parameters.Add("@PFCeil", Val(DT.Rows(I)("PFCeil")))
                DP = Sqlcmd.Parameters.Add("@ESICeil", Val(DT.Rows(I)("ESICeil")))
                DP = Sqlcmd.Parameters.Add("@OTCeil", Val(DT.Rows(I)("OTCeil")))
                DP = Sqlcmd.Parameters.Add("@PFPer", Trim(DT.Rows(I)("PFPer")))
                DP = Sqlcmd.Parameters.Add("@ESIPer", Trim(DT.Rows(I)("ESIPer")))
                DP = Sqlcmd.Parameters.Add("@OTPer", Trim(DT.Rows(I)("OTPer")))
                DP = Sqlcmd.Parameters.Add("@SOTHrs", Val(DT.Rows(I)("SOTHrs")))
                DP = Sqlcmd.Parameters.Add("@PFRound", Trim(DT.Rows(I)("PFRound")))
                DP = Sqlcmd.Parameters.Add("@ESIRound", Trim(DT.Rows(I)("ESIRound")))
                DP = Sqlcmd.Parameters.Add("@NetRound", Val(DT.Rows(I)("NetRound")))
                DP = Sqlcmd.Parameters.Add("@EarnRound", Val(DT.Rows(I)("EarnRound")))
                DP = Sqlcmd.Parameters.Add("@PayPeriodId", Val(DT.Rows(I)("PayPeriodId")))
                DP = Sqlcmd.Parameters.Add("@EPF", Trim(DT.Rows(I)("EPF")))
                DP = Sqlcmd.Parameters.Add("@EPS", Trim(DT.Rows(I)("EPS")))
                DP = Sqlcmd.Parameters.Add("@EPSCeil", Val(DT.Rows(I)("EPSCeil")))
                DP = Sqlcmd.Parameters.Add("@EmpESI", Trim(DT.Rows(I)("EmpESI")))
                DP = Sqlcmd.Parameters.Add("@LWF", Trim(DT.Rows(I)("LWF")))
                DP = Sqlcmd.Parameters.Add("@ShiftCatId", Trim(DT.Rows(I)("ShiftCatId")))
                DP = Sqlcmd.Parameters.Add("@OTType", Trim(DT.Rows(I)("OTType")))
                DP = Sqlcmd.Parameters.Add("@OTDays", Val(DT.Rows(I)("OTDays")))
                DP = Sqlcmd.Parameters.Add("@OTPer1", Trim(DT.Rows(I)("OTPer1")))
                DP = Sqlcmd.Parameters.Add("@OTPer1Amt", Trim(DT.Rows(I)("OTPer1Amt")))
                DP = Sqlcmd.Parameters.Add("@FixOt", Val(DT.Rows(I)("FixOt")))
                DP = Sqlcmd.Parameters.Add("@OTESIFLAG", Trim(DT.Rows(I)("OTESIFLAG")))
                ' DataColumnCollection falls back to a case-insensitive name match, so "MinOT"
                ' finds the column even if the document spells it "MinOt".
                DP = Sqlcmd.Parameters.Add("@MinOt", Val(DT.Rows(I)("MinOT")))
                DP = Sqlcmd.Parameters.Add("@OtRound", Val(DT.Rows(I)("OtRound")))
                DP = Sqlcmd.Parameters.Add("@ProfTaxCalc", Trim(DT.Rows(I)("ProfTaxCalc")))
                Sqlcmd.ExecuteNonQuery()
                Sqlcmd.Parameters.Clear()
            Next
            DT = Nothing
            ' The table count only tells whether a second table exists. That table must be named
            ' "TblBonus" for the lookup below to find it.
            If MyDataSet.Tables.Count > 1 Then
                ' A new command replaces the header command, so the bonus procedure starts with no
                ' leftover parameters while staying on the same transaction.
                Sqlcmd = New SqlClient.SqlCommand
                With Sqlcmd
                    .Connection = sqlcon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "HPayParBonusSave"
                    .Transaction = sqlTran
                End With
                Dim DTBonus As DataTable
                DTBonus = MyDataSet.Tables("TblBonus")
                For I = 0 To DTBonus.Rows.Count - 1
                    DP = New SqlClient.SqlParameter
                    DP = Sqlcmd.Parameters.Add("@CompanyId", Val(DTBonus.Rows(I)("CompanyId")))
                    DP = Sqlcmd.Parameters.Add("@CatId", Val(DTBonus.Rows(I)("CatId")))
                    DP = Sqlcmd.Parameters.Add("@DeptId", Val(DTBonus.Rows(I)("DeptId")))
                    DP = Sqlcmd.Parameters.Add("@DesgId", Val(DTBonus.Rows(I)("DesgId")))
                    DP = Sqlcmd.Parameters.Add("@AttBonus", Val(DTBonus.Rows(I)("AttBonus")))
                    DP = Sqlcmd.Parameters.Add("@Attbonus05", Val(DTBonus.Rows(I)("AttBonus05")))
                    DP = Sqlcmd.Parameters.Add("@AttBonus1", Val(DTBonus.Rows(I)("AttBonus1")))
                    DP = Sqlcmd.Parameters.Add("@AttBonOneH", Val(DTBonus.Rows(I)("AttBonOneH")))
                    DP = Sqlcmd.Parameters.Add("@BonusType", Trim(DTBonus.Rows(I)("BonusType")))
                    DP = Sqlcmd.Parameters.Add("@SlNo", Val(DTBonus.Rows(I)("SlNo")))
                    Sqlcmd.ExecuteNonQuery()
                    Sqlcmd.Parameters.Clear()
                Next
                DTBonus = Nothing
            End If
            sqlTran.Commit()

        Catch Sqler As SqlException
            sqlTran.Rollback()
            PayParamterSave = Sqler.Message
        Finally
            DisposeConnect()
            Sqlcmd = Nothing
        End Try
    End Function
#Region "Pay Parameters to Retrieves"
    ''' <summary>
    ''' Reads pay parameters for a company through HPayparRetrieve and returns every result set as
    ''' an XmlDocument built by GetXMLDoc. No transaction is used, and the class-level DS and
    ''' SqlDataAdap fields are overwritten on each call.
    ''' </summary>
    <WebMethod(Description:="Pay Parameters Details to Get")> _
    Function PayParRetrieve(ByVal CompanyId As Long) As XmlDocument
        DS = New DataSet()
        Dim Sqlcmd As SqlCommand
        Dim SqlParam As New SqlClient.SqlParameter
        MakeConnect()
        Try
            Sqlcmd = New SqlCommand
            SqlParam = New SqlClient.SqlParameter
            With Sqlcmd
                .Connection = sqlcon
                .CommandText = "HPayparRetrieve"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = Sqlcmd.Parameters.Add("@CompanyId", Val(CompanyId))
            SqlDataAdap = New SqlDataAdapter(Sqlcmd)
            ' SqlDataAdapter.Fill adds one DataTable to DS for each result set the procedure
            ' returns.
            SqlDataAdap.Fill(DS)
            ' DisposeConnect is called here on success and again in the Catch on failure, because
            ' this method has no Finally block.
            DisposeConnect()
            PayParRetrieve = New XmlDocument()
            PayParRetrieve = GetXMLDoc(DS)
            Sqlcmd = Nothing
            Return PayParRetrieve
        Catch ex As Exception
            DisposeConnect()
            ' Throw with no argument rethrows the original exception with its stack trace, after
            ' the connection has been disposed.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Fetches pay details for one employee and pay period through HEmployeeHelpNew and returns
    ''' them as XML. The four string arguments are passed through trimmed, and the stored procedure
    ''' alone decides what they select.
    ''' </summary>
    <WebMethod(Description:="Pay Employee Details to Get")> _
    Function EmployeeHelp(ByVal EmpId As Long, ByVal PayPeriodId As Long, ByVal LoanCond As String, ByVal Actuals As String, ByVal Earnings As String, ByVal Deductions As String) As XmlDocument
        DS = New DataSet()
        Dim Sqlcmd As SqlCommand
        Dim SqlParam As New SqlClient.SqlParameter
        MakeConnect()
        Try
            Sqlcmd = New SqlCommand
            SqlParam = New SqlClient.SqlParameter
            With Sqlcmd
                .Connection = sqlcon
                .CommandText = "HEmployeeHelpNew"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = Sqlcmd.Parameters.Add("@EmpId", Val(EmpId))
            SqlParam = Sqlcmd.Parameters.Add("@PayPeriodId", Val(PayPeriodId))
            SqlParam = Sqlcmd.Parameters.Add("@LoanCond", Trim(LoanCond))
            SqlParam = Sqlcmd.Parameters.Add("@Actuals", Trim(Actuals))
            SqlParam = Sqlcmd.Parameters.Add("@Earnings", Trim(Earnings))
            SqlParam = Sqlcmd.Parameters.Add("@Deductions", Trim(Deductions))
            SqlDataAdap = New SqlDataAdapter(Sqlcmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            EmployeeHelp = New XmlDocument()
            EmployeeHelp = GetXMLDoc(DS)
            Sqlcmd = Nothing
            Return EmployeeHelp
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
#End Region
#End Region 'Pay Period
#Region " Pay Allowances Save "
    ''' <summary>
    ''' Saves allowance rows from the first table of the document through HPayAllowanceSave, one
    ''' call per row in one transaction. Returns Nothing on success or the SqlException message
    ''' after rollback.
    ''' </summary>
    <WebMethod(Description:="PayAllowances Save")> _
    Function PayAllowanceSave(ByVal XmlDoc As XmlDocument) As String
        Dim Sqlcmd As New SqlCommand
        Dim DP As SqlClient.SqlParameter
        Dim I As Integer
        Dim MyDataSet As New DataSet()
        MyDataSet = RetDataSet(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            With Sqlcmd
                .Connection = sqlcon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayAllowanceSave"
                .Transaction = sqlTran
            End With
            Dim DT As DataTable
            DT = MyDataSet.Tables(0)
            For I = 0 To DT.Rows.Count - 1
                DP = New SqlClient.SqlParameter
                DP = Sqlcmd.Parameters.Add("@PayPeriodId", Val(DT.Rows(I)("PayPeriodId")))
                DP = Sqlcmd.Parameters.Add("@EmpId", Val(DT.Rows(I)("EmpId")))
                DP = Sqlcmd.Parameters.Add("@PayId", Val(DT.Rows(I)("PayId")))
                DP = Sqlcmd.Parameters.Add("@AllowAmt", Val(DT.Rows(I)("AllowAmt")))
                DP = Sqlcmd.Parameters.Add("@SlNo", Val(DT.Rows(I)("SlNo")))
                ' EntryDt is sent as trimmed text, while amounts and ids go through Val. So
                ' "1500.50" becomes 1500.5 and an empty AllowAmt becomes 0.
                DP = Sqlcmd.Parameters.Add("@EntryDt", Trim(DT.Rows(I)("EntryDt")))
                Sqlcmd.ExecuteNonQuery()
                Sqlcmd.Parameters.Clear()
            Next
            DT = Nothing
            sqlTran.Commit()
        Catch Sqler As SqlException
            sqlTran.Rollback()
            PayAllowanceSave = Sqler.Message
        Finally
            DisposeConnect()
            Sqlcmd = Nothing
        End Try
    End Function
#End Region


End Class
