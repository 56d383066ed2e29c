Imports System
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO.File
Imports System.Xml
Imports System.Xml.XPath


Partial Public Class PayRollServ
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Saves one TDS actuals record in one transaction. A header goes through PayTDSActualHdrSave;
    ''' then, unless the header's OpType is "Delete", its heads rows and income rows go through two
    ''' detail procedures. Returns the header's TDSWorkId as text on success or the SqlException
    ''' message after rollback.
    ''' </summary>
    <WebMethod(Description:="Saving the PayTDSWork")> _
    Public Function VPayTDSActualSave(ByVal xmlDoc As System.Xml.XmlDocument) As String
        Dim sqlcmd1 As SqlCommand
        Dim i As Integer
        Dim paramId, param As SqlParameter
        Dim Opr As String
        Dim dsext As New DataSet
        Dim maxid1 As Integer
        i = 0

        ' The tables are read by position: table 0 is the header, table 1 feeds
        ' PayTDSAcutalDtlSave and table 2 feeds PayTDSActualDtlIncSave.
        dsext = cnvtToDs(xmlDoc)

        Try

            MakeConnect()

            sqlTran = SqlCon.BeginTransaction()

            sqlcmd1 = New SqlCommand
            param = New SqlParameter
            paramId = New SqlParameter


            sqlcmd1.Connection = SqlCon
            sqlcmd1.CommandText = "PayTDSActualHdrSave"
            sqlcmd1.CommandType = CommandType.StoredProcedure
            sqlcmd1.Transaction = sqlTran
            With dsext.Tables(0)

                ' The id parameter is built by hand so its direction and Int64 type are set before
                ' it is added. The procedure can then write a new id back into it.
                paramId.ParameterName = "@TDSWorkId"
                paramId.Direction = ParameterDirection.InputOutput
                paramId.DbType = DbType.Int64
                paramId.Value = Val(.Rows(i)("TDSWorkId"))
                ' maxid1 starts as the incoming id; a value of 0 is the case where the id written
                ' back by the procedure is taken instead.
                maxid1 = Val(.Rows(i)("TDSWorkId"))

                param = sqlcmd1.Parameters.Add(paramId)
                param = sqlcmd1.Parameters.Add("@EmpId", Val(.Rows(i)("EmpId")))
                param = sqlcmd1.Parameters.Add("@FYear", Trim(.Rows(i)("FYear")))
                param = sqlcmd1.Parameters.Add("@CrDt", Trim(.Rows(i)("CrDt")))
                param = sqlcmd1.Parameters.Add("@LstMDt", Trim(.Rows(i)("LstMDt")))
                param = sqlcmd1.Parameters.Add("@LstMby", Val(.Rows(i)("LstMby")))
                param = sqlcmd1.Parameters.Add("@Basic", Val(.Rows(i)("Basic")))
                param = sqlcmd1.Parameters.Add("@DA", Val(.Rows(i)("DA")))
                param = sqlcmd1.Parameters.Add("@HRA", Val(.Rows(i)("HRA")))
                param = sqlcmd1.Parameters.Add("@Conv", Val(.Rows(i)("Conv")))
                param = sqlcmd1.Parameters.Add("@Bonus", Val(.Rows(i)("Bonus")))
                param = sqlcmd1.Parameters.Add("@LeaveWage", Val(.Rows(i)("LeaveWage")))
                param = sqlcmd1.Parameters.Add("@Gross", Val(.Rows(i)("Gross")))
                param = sqlcmd1.Parameters.Add("@ActHraRec", Val(.Rows(i)("ActHraRec")))
                param = sqlcmd1.Parameters.Add("@ActRentPaid", Val(.Rows(i)("ActRentPaid")))
                param = sqlcmd1.Parameters.Add("@ActFourtyDA", Val(.Rows(i)("ActFourtyDA")))
                param = sqlcmd1.Parameters.Add("@TotalTaxInC", Val(.Rows(i)("TotalTaxInC")))
                param = sqlcmd1.Parameters.Add("@CessAmt", Val(.Rows(i)("CessAmt")))
                param = sqlcmd1.Parameters.Add("@TotalTaxPay", Val(.Rows(i)("TotalTaxPay")))
                param = sqlcmd1.Parameters.Add("@SurChar", Val(.Rows(i)("SurChar")))
                param = sqlcmd1.Parameters.Add("@NoofMonth", Val(.Rows(i)("NoofMonth")))
                param = sqlcmd1.Parameters.Add("@ProcMonth", Val(.Rows(i)("ProcMonth")))
                param = sqlcmd1.Parameters.Add("@FPayPeriodId", Val(.Rows(i)("FPayPeriodId")))
                param = sqlcmd1.Parameters.Add("@TPayPeriodId", Val(.Rows(i)("TPayPeriodId")))
                param = sqlcmd1.Parameters.Add("@TDSPMAmt", Val(.Rows(i)("TDSPMAmt")))
                param = sqlcmd1.Parameters.Add("@LessHRA", Val(.Rows(i)("LessHRA")))
                param = sqlcmd1.Parameters.Add("@TaxonSlab", Val(.Rows(i)("TaxonSlab")))
                param = sqlcmd1.Parameters.Add("@DedAggAmt", Val(.Rows(i)("DedAggAmt")))
                param = sqlcmd1.Parameters.Add("@OpType", Trim(.Rows(i)("OpType")))

                sqlcmd1.ExecuteNonQuery()

                Opr = Trim(.Rows(i)("OpType"))
                ' Worked case: TDSWorkId "0" leaves maxid1 at 0, the procedure writes back, say,
                ' 57, and maxid1 becomes 57. An existing id such as 12 is kept and the output
                ' value is ignored. CInt throws OverflowException if the returned Int64 exceeds
                ' Int32 range.
                If maxid1 = 0 Then
                    maxid1 = CInt(paramId.Value)
                End If
            End With
            ' For "Delete" only the header procedure runs, and tables 1 and 2 are not read at all.
            If Opr <> "Delete" Then
                With dsext.Tables(1)
                    For i = 0 To .Rows.Count - 1

                        ' Each detail row gets its own command bound to the same connection and
                        ' transaction, so no parameter clearing is needed between rows.
                        sqlcmd1 = New SqlCommand
                        param = New SqlParameter

                        sqlcmd1.Connection = SqlCon
                        sqlcmd1.CommandText = "PayTDSAcutalDtlSave"
                        sqlcmd1.CommandType = CommandType.StoredProcedure
                        sqlcmd1.Transaction = sqlTran

                        ' Every detail row is linked to maxid1, the header id resolved above, not
                        ' to an id column in the detail table.
                        param = sqlcmd1.Parameters.Add("@TDSWorkId", Val(maxid1))
                        param = sqlcmd1.Parameters.Add("@EmpId", Val(.Rows(i)("EmpId")))
                        param = sqlcmd1.Parameters.Add("@TDSHeadsId", Val(.Rows(i)("TDSHeadsId")))
                        param = sqlcmd1.Parameters.Add("@Amount", Val(.Rows(i)("Amount")))
                        sqlcmd1.ExecuteNonQuery()

                    Next
                End With
                With dsext.Tables(2)
                    For i = 0 To .Rows.Count - 1

                        sqlcmd1 = New SqlCommand
                        param = New SqlParameter

                        sqlcmd1.Connection = SqlCon
                        sqlcmd1.CommandText = "PayTDSActualDtlIncSave"
                        sqlcmd1.CommandType = CommandType.StoredProcedure
                        sqlcmd1.Transaction = sqlTran

                        ' The income rows use F_-prefixed column and parameter names, unlike the
                        ' rows in table 1.
                        param = sqlcmd1.Parameters.Add("@F_TDSWorkId", Val(maxid1))
                        param = sqlcmd1.Parameters.Add("@F_EmpId", Val(.Rows(i)("F_EmpId")))
                        param = sqlcmd1.Parameters.Add("@F_PayId", Val(.Rows(i)("F_PayId")))
                        param = sqlcmd1.Parameters.Add("@Amount", Val(.Rows(i)("Amount")))
                        param = sqlcmd1.Parameters.Add("@Slno", Val(.Rows(i)("Slno")))
                        sqlcmd1.ExecuteNonQuery()

                    Next
                End With


            End If
            ' The id is set as the result only after Commit succeeds. If Commit raises a
            ' SqlException, the Catch returns its message instead.
            sqlTran.Commit()
            VPayTDSActualSave = maxid1.ToString

        Catch sqlexp As SqlException
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            VPayTDSActualSave = sqlexp.Message
        Finally
            DisposeConnect()
            param = Nothing
            sqlcmd1 = Nothing
            ' Clearing the shared field keeps this call's finished transaction from remaining in
            ' sqlTran after the method returns.
            sqlTran = Nothing
        End Try

    End Function


End Class
