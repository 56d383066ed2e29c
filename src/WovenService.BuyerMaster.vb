Option Strict Off
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.XPath

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Buyer Service"
#Region "Insert Update Delete Table tblBuyerMst"

    ''' <summary>
    ''' Saves one buyer row and its bank and country assignments in a single transaction on the
    ''' shared connection. It returns Nothing when the work commits, or the SQL Server message after
    ''' a rollback. Exceptions other than SqlException are not caught here, so they propagate after
    ''' the Finally block releases the connection.
    ''' </summary>
    <WebMethod(Description:="Buyer Save")> _
    Public Function rBuyerSave(ByVal xmlDoc As Xml.XmlDocument) As String
        Dim Cmd As SqlCommand
        Dim Param As New SqlParameter
        Dim intResult As Integer
        Dim ErrDesc As String
        Dim Buyer_id As Long
        Dim DT1 As New DataSet
        ' RetDataSet turns the posted XML into tables. The code below expects a tblBuyerMst table
        ' and, optionally, tblBankAssignDtl and tblcountryDtl.
        DT1 = RetDataSet(xmlDoc)

        Try
            MakeConnect()
            ' Every command below enlists in this one transaction, so a failure in any bank or
            ' country insert undoes the buyer row as well.
            sqlTran = SqlCon.BeginTransaction()

            ' With no tables the buyer procedure is skipped, yet the transaction is still begun
            ' and then committed with nothing written.
            If (DT1.Tables.Count <> 0) Then

                Cmd = New SqlCommand
                Param = New SqlParameter
                With Cmd
                    .Connection = SqlCon
                    .CommandText = "rBuyerSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' Only the first row of tblBuyerMst is read; any further rows are ignored.
                With DT1.Tables("tblBuyerMst").Rows(0)
                    Param = Cmd.Parameters.Add("@Buyer", Trim(.Item("Buyer")))
                    Param = Cmd.Parameters.Add("@ShCode", Trim(.Item("ShCode")))
                    Param = Cmd.Parameters.Add("@Addr1", Trim(.Item("Addr1")))
                    Param = Cmd.Parameters.Add("@Addr2", Trim(.Item("Addr2")))
                    Param = Cmd.Parameters.Add("@Addr3", Trim(.Item("Addr3")))
                    Param = Cmd.Parameters.Add("@Area", Trim(.Item("Area")))
                    Param = Cmd.Parameters.Add("@City", Trim(.Item("City")))
                    Param = Cmd.Parameters.Add("@State", Trim(.Item("State")))
                    Param = Cmd.Parameters.Add("@Country", Trim(.Item("Country")))
                    Param = Cmd.Parameters.Add("@Pincode", Trim(.Item("Pincode")))
                    Param = Cmd.Parameters.Add("@Tel", Trim(.Item("Tel")))
                    Param = Cmd.Parameters.Add("@Cell", Trim(.Item("Cell")))
                    Param = Cmd.Parameters.Add("@Fax", Trim(.Item("Fax")))
                    Param = Cmd.Parameters.Add("@Person", Trim(.Item("Person")))
                    Param = Cmd.Parameters.Add("@MailId", Trim(.Item("MailId")))
                    Param = Cmd.Parameters.Add("@WebSite", Trim(.Item("WebSite")))
                    Param = Cmd.Parameters.Add("@STaxNo", Trim(.Item("STaxNo")))
                    Param = Cmd.Parameters.Add("@CTaxNo", Trim(.Item("CTaxNo")))
                    Param = Cmd.Parameters.Add("@AreaCode", Trim(.Item("AreaCode")))
                    Param = Cmd.Parameters.Add("@IACNo", Trim(.Item("IACNo")))
                    Param = Cmd.Parameters.Add("@SBINo", Trim(.Item("SBINo")))
                    Param = Cmd.Parameters.Add("@RegNo", Trim(.Item("RegNo")))
                    ' Val takes the leading number from the text, so "12abc" becomes 12 and a
                    ' blank or non-numeric value becomes 0. It returns a Double, so the parameter
                    ' type is inferred from that Double.
                    Param = Cmd.Parameters.Add("@AgentId", Val(.Item("AgentId")))
                    Param = Cmd.Parameters.Add("@ImporterId", Val(.Item("ImporterId")))
                    Param = Cmd.Parameters.Add("@GBuyerId", Val(.Item("GBuyerId")))
                    Param = Cmd.Parameters.Add("@LeadDays", Val(.Item("LeadDays")))
                    Param = Cmd.Parameters.Add("@SameAs", Trim(.Item("SameAs")))
                    Param = Cmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    ' This must stay the last parameter added, because the Direction and SqlDbType
                    ' lines after it act on whatever Param holds.
                    Param = Cmd.Parameters.Add("@BuyerId", Val(.Item("BuyerId")))
                    Param.Direction = ParameterDirection.InputOutput
                    Param.SqlDbType = SqlDbType.Int
                    intResult = Cmd.ExecuteNonQuery()

                    ' For a new buyer the id comes from the value the procedure leaves in the
                    ' output parameter; otherwise the caller's BuyerId is reused. For example, a
                    ' new buyer sent with BuyerId 0 that the procedure numbers 57 gets its bank
                    ' and country rows saved under 57.
                    If Trim(.Item("OpType")) = "New" Then
                        Buyer_id = Param.Value
                    Else
                        Buyer_id = CLng(Val(.Item("BuyerId")))
                    End If

                End With
            End If

            ' DataTable.ToString returns the table name, so bank rows are saved only when the
            ' second table in the set is tblBankAssignDtl.
            If DT1.Tables.Count > 1 AndAlso DT1.Tables(1).ToString = "tblBankAssignDtl" Then
                For k As Integer = 0 To DT1.Tables("tblBankAssignDtl").Rows.Count - 1
                    Cmd = New SqlCommand
                    Param = New SqlParameter
                    With Cmd
                        .Connection = SqlCon
                        .CommandText = "RSaveBankAssign"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With

                    With DT1.Tables("tblBankAssignDtl").Rows(k)
                        Param = Cmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                        ' Buyer_id, not a value from the row, links each bank row to the buyer
                        ' just saved.
                        Param = Cmd.Parameters.Add("@BuyerId", Val(Buyer_id))
                        Param = Cmd.Parameters.Add("@GenId", Val(.Item("GenId")))
                        Param = Cmd.Parameters.Add("@BankId", Val(.Item("BankId")))
                        Param = Cmd.Parameters.Add("@Slno", Val(.Item("Slno")))
                        intResult = Cmd.ExecuteNonQuery()
                    End With
                Next
            End If


            ' This block and the next both read tblcountryDtl by name. This one runs whenever
            ' exactly three tables arrived, and the next runs whenever the second table is
            ' tblcountryDtl.
            If DT1.Tables.Count = 3 Then
                For j As Integer = 0 To DT1.Tables("tblcountryDtl").Rows.Count - 1
                    Cmd = New SqlCommand
                    Param = New SqlParameter
                    With Cmd
                        .Connection = SqlCon
                        .CommandText = "RSaveCountryAssgin"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With

                    With DT1.Tables("tblcountryDtl").Rows(j)
                        Param = Cmd.Parameters.Add("@companyId", Val(.Item("CompanyId")))
                        Param = Cmd.Parameters.Add("@BuyerId", Val(Buyer_id))
                        Param = Cmd.Parameters.Add("@CountryId", Val(.Item("CountryId")))
                        Param = Cmd.Parameters.Add("@Slno", Val(.Item("Slno")))
                        intResult = Cmd.ExecuteNonQuery()
                    End With
                Next
            End If

            If DT1.Tables.Count > 1 AndAlso DT1.Tables(1).ToString = "tblcountryDtl" Then
                For j As Integer = 0 To DT1.Tables("tblcountryDtl").Rows.Count - 1
                    Cmd = New SqlCommand
                    Param = New SqlParameter
                    With Cmd
                        .Connection = SqlCon
                        .CommandText = "RSaveCountryAssgin"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With

                    With DT1.Tables("tblcountryDtl").Rows(j)
                        Param = Cmd.Parameters.Add("@companyId", Val(.Item("CompanyId")))
                        Param = Cmd.Parameters.Add("@BuyerId", Val(Buyer_id))
                        Param = Cmd.Parameters.Add("@CountryId", Val(.Item("CountryId")))
                        Param = Cmd.Parameters.Add("@Slno", Val(.Item("Slno")))
                        intResult = Cmd.ExecuteNonQuery()
                    End With
                Next
            End If

            ' Commit is reached only after every command succeeded; a SqlException from any of
            ' them jumps to the rollback instead.
            sqlTran.Commit()
        Catch ex As SqlException
            sqlTran.Rollback()
            ErrDesc = ex.Message
        Finally
            ' sqlTran is class-level state, so it is cleared here before DisposeConnect releases
            ' the connection.
            Param = Nothing
            sqlTran = Nothing
            Cmd = Nothing
            DisposeConnect()
        End Try
        Return ErrDesc
    End Function
#End Region

#Region "Buyer Details"
    ''' <summary>
    ''' Returns every result set of the rBuyerDet procedure for one buyer as an XML document built
    ''' by GetXMLDoc. The call only reads, so no transaction is opened. Any exception is rethrown
    ''' unchanged after the connection is released.
    ''' </summary>
    <WebMethod(Description:="Buyer Details")> _
    Public Function rBuyerDet(ByVal lngBuyerId As Integer) As System.Xml.XmlDocument
        Dim Cmd As SqlCommand
        Dim Param As New SqlParameter
        ' DS and SqlDataAdap are class-level fields reused across calls, not locals.
        DS = New DataSet
        MakeConnect()
        Try
            Cmd = New SqlCommand
            Param = New SqlParameter
            With Cmd
                .Connection = SqlCon
                .CommandText = "rBuyerDet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val turns the Integer into a Double, so the parameter is sent with the type inferred
            ' from a Double.
            Param = Cmd.Parameters.Add("@BuyerId", Val(lngBuyerId))
            SqlDataAdap = New SqlDataAdapter(Cmd)
            ' Fill adds one table to DS for each result set the procedure returns.
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New System.Xml.XmlDocument
            XmlDoc = GetXMLDoc(DS)
            rBuyerDet = XmlDoc
        Catch
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "Buyer Delete"
    ''' <summary>
    ''' Deletes one buyer through the rBuyerMstDelete procedure inside a transaction. It returns
    ''' Nothing on success, because the function value is assigned only in the SqlException handler,
    ''' where it receives the error message after the rollback.
    ''' </summary>
    <WebMethod()> _
    Public Function rBuyerMstDelete(ByVal intBuyerId As Integer) As String
        Dim objCmd As SqlCommand
        Dim objParam As New SqlParameter
        DS = New DataSet
        Dim intvalue As Integer
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            objCmd = New SqlCommand
            objParam = New SqlParameter
            With objCmd
                .Connection = SqlCon
                .CommandText = "rBuyerMstDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            objParam = objCmd.Parameters.Add("@BuyerId", Val(intBuyerId))
            SqlDataAdap = New SqlDataAdapter(objCmd)
            intvalue = objCmd.ExecuteNonQuery()
            sqlTran.Commit()

        Catch ex As SqlException
            sqlTran.Rollback()
            ' Assigning to the function name sets the return value without leaving the method, so
            ' Finally still runs.
            rBuyerMstDelete = ex.Message
        Finally
            sqlTran = Nothing
            objCmd = Nothing
            objParam = Nothing
            DisposeConnect()
        End Try

    End Function
#End Region



#End Region
End Class
