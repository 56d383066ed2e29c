Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Xml.XPath
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports Callavel.Quasanix.Dotnet.WebService.Util
Imports System.Data.OleDb
Imports System.Management


Partial Public Class PayRollServ
    Inherits System.Web.Services.WebService
#Region " TAX Save"
    ''' <summary>
    ''' Saves one tax-year header through kTAXhdrsave. Unless the header's OpType is "Delete", it
    ''' then saves the rows of tblTaxSetting through kTAXSAVE and the rows of tblTaxSettingIns
    ''' through KTaxDtlInsSave, all in one transaction on the class-level connection. The header
    ''' must run first because every child row is keyed by the TaxYrId the header procedure writes
    ''' back. On success the Integer id comes back as a string, e.g. 12 becomes "12". On a
    ''' SqlException, or a NullReferenceException in the child stage, the transaction is rolled back
    ''' and the exception message is returned instead.
    ''' </summary>
    <WebMethod(Description:="TAX Save")> _
  Public Function kTAXSave(ByVal xmlDoc As Xml.XmlDocument) As String
        Dim sqlcmd As SqlCommand
        Dim sqlparam As New SqlParameter
        Dim sqlparam1 As New SqlParameter
        Dim TAXYrId As Integer
        Dim dsTAX As New DataSet("tblTax")
        ' The DataSet name given above is replaced by whatever RetDataSet builds from the XML, so
        ' the table names come from the incoming document.
        dsTAX = RetDataSet(xmlDoc)
        ' These two calls sit outside the Try, so an exception from them goes straight to the
        ' caller and the Finally block does not run.
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction()
        Try
            ' With no tables the Else branch is skipped and the empty transaction still commits.
            ' The method then returns "0", because TAXYrId was never set.
            If dsTAX.Tables.Count = 0 Then ' no items in the table in XML
            Else
                sqlcmd = New SqlCommand
                sqlparam = New SqlParameter

                With sqlcmd
                    .Connection = SqlCon
                    .CommandText = "kTAXhdrsave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' Only the first row of tblTaxhdr is read and any further header rows are ignored.
                ' If the table is absent, Tables returns Nothing and the NullReferenceException is
                ' raised outside the inner handler. Neither handler in this method catches it, so
                ' it passes to the caller after Finally runs.
                With dsTAX.Tables("tblTaxhdr").Rows(0)
                    ' The id parameter is built by hand so it can be InputOutput with an explicit
                    ' Int type. The incoming TaxYrId goes in, and the value the procedure writes
                    ' back is read into TAXYrId after execution.
                    sqlparam1.ParameterName = "@TaxYrId"
                    sqlparam1.SqlDbType = SqlDbType.Int
                    ' Val reads the leading number of the text and yields 0 for empty or
                    ' non-numeric text, e.g. "15" gives 15 and "" gives 0.
                    sqlparam1.Value = Val(.Item("TaxYrId"))
                    sqlparam1.Direction = ParameterDirection.InputOutput
                    sqlparam = sqlcmd.Parameters.Add(sqlparam1)
                    ' Parameters.Add(name, value) infers the SQL type from the value. The Double
                    ' from Val maps to a float parameter and a trimmed string maps to nvarchar, so
                    ' any narrower typing happens in the stored procedure.
                    sqlparam = sqlcmd.Parameters.Add("@ResMedclaim", Val(.Item("ResMedclaim")))
                    sqlparam = sqlcmd.Parameters.Add("@ResInvestment", Val(.Item("ResInvestment")))
                    sqlparam = sqlcmd.Parameters.Add("@Maxconvallowed", Val(.Item("Maxconvallowed")))
                    sqlparam = sqlcmd.Parameters.Add("@ActHRA", Val(.Item("ACTHRA")))
                    sqlparam = sqlcmd.Parameters.Add("@MedAllowCeiling", Val(.Item("MedAllowCeiling")))
                    sqlparam = sqlcmd.Parameters.Add("@SurPer", Val(.Item("SurPer")))
                    sqlparam = sqlcmd.Parameters.Add("@CessPer", Val(.Item("CessPer")))
                    ' FYear and OpType are passed as trimmed text. This method itself only tests
                    ' OpType for the exact text "Delete".
                    sqlparam = sqlcmd.Parameters.Add("@FYear", Trim(.Item("FYear")))
                    sqlparam = sqlcmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    sqlcmd.ExecuteNonQuery()
                End With
                ' Read after ExecuteNonQuery, since an output value is only filled in once the
                ' command has run. Every child row below is written under this key.
                TAXYrId = sqlparam1.Value
                Try
                    ' The comparison is against the trimmed text. For a delete only the header
                    ' call is made and both child tables are left untouched.
                    If Trim(dsTAX.Tables("tblTaxhdr").Rows(0).Item("OpType")) <> "Delete" Then
                        ' The IsNot Nothing and row-count guards make both child tables optional,
                        ' so either may be missing or empty.
                        If dsTAX.Tables("tblTaxSetting") IsNot Nothing AndAlso dsTAX.Tables("tblTaxSetting").Rows.Count <> 0 Then
                            With dsTAX.Tables("tblTaxSetting")
                                ' Each setting row gets a fresh command, so no parameters carry
                                ' over from the previous row. Every row uses the header's TAXYrId,
                                ' not any id stored in the row.
                                For k As Integer = 0 To .Rows.Count - 1
                                    sqlcmd = New SqlCommand
                                    sqlparam = New SqlParameter
                                    sqlcmd.Connection = SqlCon
                                    sqlcmd.CommandText = "kTAXSAVE"
                                    sqlcmd.CommandType = CommandType.StoredProcedure
                                    sqlcmd.Transaction = sqlTran
                                    sqlparam = sqlcmd.Parameters.Add("@TaxYrId", Val(TAXYrId))
                                    sqlparam = sqlcmd.Parameters.Add("@TaxID", Val(.Rows(k).Item("TaxID")))
                                    ' A column name such as "GendeR" still resolves, because
                                    ' DataRow.Item by name falls back to a case-insensitive match
                                    ' when no column has that exact name.
                                    sqlparam = sqlcmd.Parameters.Add("@Gender", Trim(.Rows(k).Item("GendeR")))
                                    sqlparam = sqlcmd.Parameters.Add("@MinValue", Val(.Rows(k).Item("Minvalue")))
                                    sqlparam = sqlcmd.Parameters.Add("@MaxValue", Val(.Rows(k).Item("Maxvalue")))
                                    sqlparam = sqlcmd.Parameters.Add("@Formula", Trim(.Rows(k).Item("Formula")))
                                    sqlparam = sqlcmd.Parameters.Add("@slNo", Val(.Rows(k).Item("SlNo")))
                                    sqlparam = sqlcmd.Parameters.Add("@TaxPer", Val(.Rows(k).Item("TaxPer")))
                                    sqlparam = sqlcmd.Parameters.Add("@FYear", Trim(.Rows(k).Item("FYear")))
                                    sqlparam = sqlcmd.Parameters.Add("@OpType", Trim(.Rows(k).Item("OpType")))
                                    sqlcmd.ExecuteNonQuery()
                                Next
                            End With
                        End If
                        ' Runs after the setting rows and in the same transaction, so a
                        ' SqlException in either loop undoes the header and both sets of rows.
                        If dsTAX.Tables("tblTaxSettingIns") IsNot Nothing AndAlso dsTAX.Tables("tblTaxSettingIns").Rows.Count <> 0 Then
                            With dsTAX.Tables("tblTaxSettingIns")
                                For k As Integer = 0 To .Rows.Count - 1
                                    sqlcmd = New SqlCommand
                                    sqlparam = New SqlParameter
                                    sqlcmd.Connection = SqlCon
                                    sqlcmd.CommandText = "KTaxDtlInsSave"
                                    sqlcmd.CommandType = CommandType.StoredProcedure
                                    sqlcmd.Transaction = sqlTran
                                    sqlparam = sqlcmd.Parameters.Add("@TaxYrId", Val(TAXYrId))
                                    sqlparam = sqlcmd.Parameters.Add("@Ins", Trim(.Rows(k).Item("Ins")))
                                    sqlparam = sqlcmd.Parameters.Add("@Slno", Val(.Rows(k).Item("Slno")))
                                    sqlcmd.ExecuteNonQuery()
                                Next
                            End With
                        End If
                    End If
                Catch NullExcept As NullReferenceException
                    ' This handler rolls back and returns the message directly, so the outer
                    ' Commit is skipped. Finally still clears the fields and disposes the
                    ' connection.
                    sqlTran.Rollback()
                    Return NullExcept.Message
                End Try

            End If
            ' Reached both when the document had no tables and after every row has succeeded.
            sqlTran.Commit()
            Return TAXYrId
        Catch sqlExcept As SqlException
            ' Only SqlException is caught at this level. Any other exception type passes to the
            ' caller after the Finally block runs.
            sqlTran.Rollback()
            Return sqlExcept.Message

        Finally
            ' Clearing the class-level sqlTran keeps this finished transaction from being seen by
            ' later calls. DisposeConnect then releases the shared connection.
            sqlcmd = Nothing
            sqlTran = Nothing
            sqlparam = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "KTDSSave"
    ''' <summary>
    ''' Writes one employee's tax computation row from tblTDS through KTDSSAVE inside a transaction.
    ''' Every figure goes through Val, so blank or non-numeric text becomes 0 rather than an error.
    ''' On success the return value is never set, so callers get Nothing. A SqlException returns its
    ''' message with "~" appended, so a non-empty result only comes from that failure.
    ''' </summary>
    <WebMethod(Description:="Tax Save")> _
 Public Function KTDSSave(ByVal XmlDoc As XmlDocument) As String
        Dim sqlcmd As SqlCommand
        Dim sqlparam As New SqlParameter
        Dim sqlparam1 As SqlParameter
        Dim TDSId As Integer
        Dim ds As New DataSet("TDS")
        ' The result of RetDataSet replaces the "TDS" DataSet created above.
        ds = RetDataSet(XmlDoc)
        Try
            ' Unlike kTAXSave, the connection is opened inside the Try. Only SqlException is
            ' handled, though, so other failures still go to the caller.
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            ' A missing tblTDS table makes Tables return Nothing and raises a
            ' NullReferenceException, which this method does not catch. An empty table commits an
            ' empty transaction.
            If ds.Tables("tblTDS").Rows.Count <> 0 Then
                ' Only the first row is saved and any further rows are ignored.
                With ds.Tables("tblTDS").Rows(0)
                    sqlcmd = New SqlCommand
                    sqlparam = New SqlParameter
                    sqlcmd.Connection = SqlCon
                    sqlcmd.CommandText = "KTDSSAVE"
                    sqlcmd.CommandType = CommandType.StoredProcedure
                    sqlcmd.Transaction = sqlTran
                    sqlparam = sqlcmd.Parameters.Add("@FromID", Val(.Item("FromID")))
                    sqlparam = sqlcmd.Parameters.Add("@ToID", Val(.Item("ToID")))
                    sqlparam = sqlcmd.Parameters.Add("@EmpId", Val(.Item("EmpID")))
                    sqlparam = sqlcmd.Parameters.Add("@TotSal", Val(.Item("TotSal")))
                    sqlparam = sqlcmd.Parameters.Add("@TotPF", Val(.Item("TotPF")))
                    sqlparam = sqlcmd.Parameters.Add("@Maxcon", Val(.Item("Maxcon")))
                    sqlparam = sqlcmd.Parameters.Add("@Actcon", Val(.Item("Actcon")))
                    sqlparam = sqlcmd.Parameters.Add("@TotMaxcon", Val(.Item("totMaxcon")))
                    sqlparam = sqlcmd.Parameters.Add("@totActcon", Val(.Item("TotActcon")))
                    sqlparam = sqlcmd.Parameters.Add("@Bonus", Val(.Item("Bonus")))
                    sqlparam = sqlcmd.Parameters.Add("@LW", Val(.Item("LW")))
                    sqlparam = sqlcmd.Parameters.Add("@BlTot", Val(.Item("BlTot")))
                    sqlparam = sqlcmd.Parameters.Add("@MaxHRa", Val(.Item("MaxHRa")))
                    sqlparam = sqlcmd.Parameters.Add("@ActHRa", Val(.Item("ACtHRA")))
                    sqlparam = sqlcmd.Parameters.Add("@TotMAxHRA", Val(.Item("TotMaxHRA")))
                    sqlparam = sqlcmd.Parameters.Add("@TotActHRA", Val(.Item("TotActHRa")))
                    sqlparam = sqlcmd.Parameters.Add("@Sal10", Val(.Item("Sal10")))
                    sqlparam = sqlcmd.Parameters.Add("@Sal50", Val(.Item("Sal50")))
                    sqlparam = sqlcmd.Parameters.Add("@LeastVal", Val(.Item("LeastVal")))
                    sqlparam = sqlcmd.Parameters.Add("@HRA", Val(.Item("HRA")))
                    sqlparam = sqlcmd.Parameters.Add("@Conv", Val(.Item("Conv")))
                    sqlparam = sqlcmd.Parameters.Add("@HCTot", Val(.Item("HCTot")))
                    sqlparam = sqlcmd.Parameters.Add("@PFTax", Val(.Item("PfTax")))
                    sqlparam = sqlcmd.Parameters.Add("@Loan", Val(.Item("Loan")))
                    sqlparam = sqlcmd.Parameters.Add("@ResMedClaim", Val(.Item("ResMedClaim")))
                    sqlparam = sqlcmd.Parameters.Add("@ActMedClaim", Val(.Item("ActMedClaim")))
                    sqlparam = sqlcmd.Parameters.Add("@ResInvClaim", Val(.Item("ResInvclaim")))
                    sqlparam = sqlcmd.Parameters.Add("@ActInvclaim", Val(.Item("ActInvClaim")))
                    sqlparam = sqlcmd.Parameters.Add("@Pfcon", Val(.Item("PFcon")))
                    sqlparam = sqlcmd.Parameters.Add("@HouseLoan", Val(.Item("Houseloan")))
                    sqlparam = sqlcmd.Parameters.Add("@LIC", Val(.Item("LIC")))
                    sqlparam = sqlcmd.Parameters.Add("@SchoolFee", Val(.Item("SchoolFee")))
                    sqlparam = sqlcmd.Parameters.Add("@PensionPlan", Val(.Item("PensionPlan")))
                    sqlparam = sqlcmd.Parameters.Add("@MF", Val(.Item("MF")))
                    sqlparam = sqlcmd.Parameters.Add("@TaxableAmt", Val(.Item("TaxableAmt")))
                    sqlparam = sqlcmd.Parameters.Add("@TotTAx", Val(.Item("TotTax")))
                    sqlparam = sqlcmd.Parameters.Add("@Surcharge", Val(.Item("Surcharge")))
                    sqlparam = sqlcmd.Parameters.Add("@TotPl", Val(.Item("TotPl")))
                    sqlparam = sqlcmd.Parameters.Add("@TotMed", Val(.Item("TotMed")))
                    sqlparam = sqlcmd.Parameters.Add("@TotInvest", Val(.Item("TotInvest")))
                    sqlparam = sqlcmd.Parameters.Add("@TotTs", Val(.Item("TotTs")))
                    sqlparam = sqlcmd.Parameters.Add("@Cess", Val(.Item("cess")))
                    sqlparam = sqlcmd.Parameters.Add("@TaxAmt", Val(.Item("Taxamt")))
                    sqlparam = sqlcmd.Parameters.Add("@IncSal", Val(.Item("IncSal")))
                    sqlparam = sqlcmd.Parameters.Add("@houseProp", Val(.Item("HouseProp")))
                    sqlparam = sqlcmd.Parameters.Add("@OthRes", Val(.Item("OthRes")))
                    sqlparam = sqlcmd.Parameters.Add("@L80ccc", Val(.Item("L80ccc")))
                    sqlparam = sqlcmd.Parameters.Add("@L80G", Val(.Item("L80G")))
                    sqlparam = sqlcmd.Parameters.Add("@MaxMedAllow", Val(.Item("MaxMedAllow")))
                    sqlparam = sqlcmd.Parameters.Add("@ActMedallow", Val(.Item("ActMedAllow")))
                    sqlparam = sqlcmd.Parameters.Add("@LTA", Val(.Item("LTA")))
                    sqlparam = sqlcmd.Parameters.Add("@SurPer", Val(.Item("SurPer")))
                    sqlparam = sqlcmd.Parameters.Add("@CessPer", Val(.Item("CessPer")))
                    ' OpType is the only text parameter. It is trimmed but otherwise passed
                    ' unchanged.
                    sqlparam = sqlcmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    sqlcmd.ExecuteNonQuery()
                End With
            End If
            ' Commits even when tblTDS had no rows, leaving the return value Nothing.
            sqlTran.Commit()

        Catch sqlExcept As SqlException
            sqlTran.Rollback()
            ' Assigning to the function name sets the return value without leaving the method.
            ' Finally then runs and the method ends with this text.
            KTDSSave = sqlExcept.Message & "~"

        Finally
            sqlTran = Nothing
            sqlcmd = Nothing
            sqlparam = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Saves every row of tblArr through kArrearSAVE in one transaction, with one call and a fresh
    ''' command per row. Returns Nothing on success. On a SqlException it rolls back all rows and
    ''' returns the message.
    ''' </summary>
    <WebMethod(Description:="ARREAR Save")> _
Public Function kArrearSave(ByVal xmlDoc As Xml.XmlDocument) As String
        Dim sqlcmd As SqlCommand
        Dim sqlparam As New SqlParameter
        Dim dsArr As New DataSet("tblArr")
        dsArr = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction()
        Try
            ' An XML document that yields no tables commits an empty transaction.
            If dsArr.Tables.Count <> 0 Then
                sqlcmd = New SqlCommand
                sqlparam = New SqlParameter
                ' A missing tblArr table throws a NullReferenceException at the Rows access. The
                ' empty handler below swallows it, so the method still commits and returns
                ' Nothing, just as on success. Any rows executed before such an exception stay in
                ' the transaction and are committed.
                Try
                    If dsArr.Tables("tblArr").Rows.Count <> 0 Then
                        With dsArr.Tables("tblArr")
                            For k As Integer = 0 To .Rows.Count - 1
                                sqlcmd = New SqlCommand
                                sqlparam = New SqlParameter
                                sqlcmd.Connection = SqlCon
                                sqlcmd.CommandText = "kArrearSAVE"
                                sqlcmd.CommandType = CommandType.StoredProcedure
                                sqlcmd.Transaction = sqlTran

                                ' The ids and the amount go through Val, so blank text gives 0.
                                ' The three flags and OpType are passed as trimmed text.
                                sqlparam = sqlcmd.Parameters.Add("@PayPEriodID", Val(.Rows(k).Item("PayPeriodID")))
                                sqlparam = sqlcmd.Parameters.Add("@empID", Val(.Rows(k).Item("EmpID")))
                                sqlparam = sqlcmd.Parameters.Add("@PayID", Val(.Rows(k).Item("PayID")))
                                sqlparam = sqlcmd.Parameters.Add("@ArrAmt", Val(.Rows(k).Item("ARrAmt")))
                                sqlparam = sqlcmd.Parameters.Add("@ArrFlag", Trim(.Rows(k).Item("ARrFlag")))
                                sqlparam = sqlcmd.Parameters.Add("@PFFlag", Trim(.Rows(k).Item("PFFlag")))
                                sqlparam = sqlcmd.Parameters.Add("@EsiFlag", Trim(.Rows(k).Item("EsiFlag")))
                                sqlparam = sqlcmd.Parameters.Add("@SlNo", Val(.Rows(k).Item("SlNo")))
                                sqlparam = sqlcmd.Parameters.Add("@OpType", Trim(.Rows(k).Item("OpType")))
                                sqlcmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch Nullexcept As NullReferenceException

                End Try
            End If
            ' Reached both on the normal path and after the swallowed NullReferenceException.
            sqlTran.Commit()
        Catch sqlExcept As SqlException
            sqlTran.Rollback()
            Return sqlExcept.Message

        Finally
            sqlcmd = Nothing
            sqlTran = Nothing
            sqlparam = Nothing
            DisposeConnect()
        End Try
    End Function
End Class
