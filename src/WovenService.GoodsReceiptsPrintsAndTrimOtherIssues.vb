Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Management

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Goods Receipt"
    ''' <summary>
    ''' Runs the fabric goods-receipt procedure for one PO number and returns every result set it
    ''' yields as XML through GetXMLDoc. It uses the class-level DS and SqlDataAdap fields rather
    ''' than locals, so each call replaces whatever an earlier call in the same instance left there.
    ''' Any exception is caught by the empty Catch, and the function then returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Goods Receipt for Fabric to be Entered")> _
    Public Function GrFabric(ByVal Pono As String) As XmlDocument
        DS = New DataSet
        MakeConnect()
        Dim Com As SqlCommand
        Dim Code As SqlParameter

        Try
            Com = New SqlCommand()
            With Com
                .Connection = SqlCon
                .CommandText = "rFabGrStatement"
                .CommandType = CommandType.StoredProcedure
            End With
            ' The PO number is trimmed before binding. Add(name, value) infers the parameter type
            ' from the value, which here is a string.
            Code = Com.Parameters.Add("@PoNo", Trim(Pono))
            SqlDataAdap = New SqlDataAdapter(Com)
            SqlDataAdap.Fill(DS)
            ' Fill has already buffered all rows into DS at this point, so the connection is not
            ' needed while the XML is built.
            DisposeConnect()
            GrFabric = New Xml.XmlDocument
            ' The XmlDocument created on the line above is replaced by whatever GetXMLDoc returns.
            GrFabric = GetXMLDoc(DS)
            Return GrFabric
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Follows the same flow as GrFabric but calls the trim goods-receipt procedure. It also shares
    ''' the class-level DS and SqlDataAdap fields and returns Nothing when any exception is raised.
    ''' </summary>
    <WebMethod(Description:="Goods Receipt for Trims to be Entered")> _
    Public Function GrTrims(ByVal Pono As String) As XmlDocument
        DS = New DataSet
        MakeConnect()
        Dim Com As SqlCommand
        Dim Code As SqlParameter

        Try
            Com = New SqlCommand()
            With Com
                .Connection = SqlCon
                .CommandText = "aTrimGrStatement"
                .CommandType = CommandType.StoredProcedure
            End With
            Code = Com.Parameters.Add("@PoNo", Trim(Pono))
            SqlDataAdap = New SqlDataAdapter(Com)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            GrTrims = New Xml.XmlDocument
            GrTrims = GetXMLDoc(DS)
            Return GrTrims
        Catch ex As Exception
        End Try
    End Function
#End Region

#Region "Delivery Challan"

    ''' <summary>
    ''' Fetches the data for printing an inward delivery challan, identified by challan number,
    ''' company and vendor, and returns it as XML. Unlike the goods-receipt methods it works on
    ''' local objects, and the Finally block calls DisposeConnect whether Fill succeeds or throws.
    ''' Only SqlException is caught: its message goes to the debug output and the result is Nothing.
    ''' Other exceptions still propagate after Finally runs.
    ''' </summary>
    <WebMethod(Description:="In Delivery Challan Print Retrieve")> _
    Public Function PrintDcIn(ByVal DcOutNo As Long, ByVal CompanyID As Long, ByVal VendorId As Long) As XmlDocument
        Dim DS As New DataSet("Details")
        Dim SqlDa As New SqlDataAdapter
        Dim SqlCmd As New SqlCommand
        Dim SqlPm As New SqlParameter
        Try
            MakeConnect()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "SDcInPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val converts each Long to a Double, so Add infers a floating-point parameter type.
            ' For example, DcOutNo 1025 is sent as 1025.0.
            SqlPm = SqlCmd.Parameters.Add("@dcoutno", Val(DcOutNo))
            SqlPm = SqlCmd.Parameters.Add("@companyid", Val(CompanyID))
            SqlPm = SqlCmd.Parameters.Add("@vendorid", Val(VendorId))
            SqlDa.SelectCommand = SqlCmd
            SqlDa.Fill(DS)
            PrintDcIn = New XmlDocument
            PrintDcIn = GetXMLDoc(DS)
            Return PrintDcIn
        Catch sqlex As SqlException
            Debug.Write(sqlex.Message)
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Mirrors PrintDcIn, with the same three parameters and error handling. The only difference is
    ''' that it calls the outward challan print procedure.
    ''' </summary>
    <WebMethod(Description:="Delivery Challan Print Retrieve")> _
    Public Function PrintDcOUt(ByVal DcOutNo As Long, ByVal CompanyID As Long, ByVal VendorId As Long) As XmlDocument
        Dim DS As New DataSet("Details")
        Dim SqlDa As New SqlDataAdapter
        Dim SqlCmd As New SqlCommand
        Dim SqlPm As New SqlParameter
        Try
            MakeConnect()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "SDcOutPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPm = SqlCmd.Parameters.Add("@dcoutno", Val(DcOutNo))
            SqlPm = SqlCmd.Parameters.Add("@companyid", Val(CompanyID))
            SqlPm = SqlCmd.Parameters.Add("@vendorid", Val(VendorId))
            SqlDa.SelectCommand = SqlCmd
            SqlDa.Fill(DS)
            PrintDcOUt = New XmlDocument
            PrintDcOUt = GetXMLDoc(DS)
            Return PrintDcOUt
        Catch sqlex As SqlException
            Debug.Write(sqlex.Message)
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "Purchase Order"
    ''' <summary>
    ''' Returns the fabric purchase-order print data for one PO and company as XML. No Return
    ''' statement is needed, because the result is whatever was last assigned to the function name.
    ''' A caught SqlException therefore leaves the result as Nothing.
    ''' </summary>
    <WebMethod(Description:="Fabric Purchase Order Det To Get")> _
    Public Function FabricPurchasePrint(ByVal lngPoNo As Integer, ByVal lngcompanyId As Integer) As XmlDocument
        Dim DS As New DataSet("Details")
        Dim SqlDa As New SqlDataAdapter
        Dim SqlCmd As New SqlCommand
        Dim SqlPm As New SqlParameter
        Try
            MakeConnect()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rFabPurchasePrint"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Both Integer arguments pass through Val and are therefore sent as Double values.
            SqlPm = SqlCmd.Parameters.Add("@PoNo", Val(lngPoNo))
            SqlPm = SqlCmd.Parameters.Add("@CompanyID", Val(lngcompanyId))
            SqlDa.SelectCommand = SqlCmd
            SqlDa.Fill(DS)
            FabricPurchasePrint = New XmlDocument
            FabricPurchasePrint = GetXMLDoc(DS)
        Catch sqlex As SqlException
            Debug.Write(sqlex.Message)
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Follows the same pattern as FabricPurchasePrint but is keyed by PO number alone; no company
    ''' argument is sent to the procedure.
    ''' </summary>
    <WebMethod(Description:="Trim Purchase Order Det To Get")> _
    Public Function TrimPurchasePrint(ByVal lngPoNo As Integer) As XmlDocument
        Dim DS As New DataSet("Details")
        Dim SqlDa As New SqlDataAdapter
        Dim SqlCmd As New SqlCommand
        Dim SqlPm As New SqlParameter
        Try
            MakeConnect()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rTrimPurchasePrint"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPm = SqlCmd.Parameters.Add("@PoNo", Val(lngPoNo))
            SqlDa.SelectCommand = SqlCmd
            SqlDa.Fill(DS)
            TrimPurchasePrint = New XmlDocument
            TrimPurchasePrint = GetXMLDoc(DS)
        Catch sqlex As SqlException
            Debug.Write(sqlex.Message)
        Finally
            DisposeConnect()
        End Try
    End Function

#End Region

#Region "Issues"

    ''' <summary>
    ''' Saves a trim "other issue" described by an XML document holding a header row and optional
    ''' detail rows. A new issue gets its number from the header procedure. For an existing issue,
    ''' sUpdateTrimIssueDtl is first called with Type 1, the old detail rows are deleted, and the
    ''' incoming details are re-inserted. A final sUpdateTrimIssueDtl call with Type 2 runs after
    ''' the details are in place. The method returns the issue number as text, or "Error:" followed
    ''' by the exception text when a SqlException occurs.
    ''' </summary>
    <WebMethod(Description:="Save Trim Other Issues")> _
    Public Function SaveTrimOtherIssues(ByVal XmlDoc As XmlDocument) As String
        Dim Com As SqlCommand
        Dim Code As SqlParameter = New SqlParameter
        Dim DS As DataSet = New DataSet
        ' RetDataSet turns the incoming XML into tables. The code expects them to be named
        ' tblTrimIssueHdr and tblTrimIssueDtl, and it reads only row 0 of the header table.
        DS = RetDataSet(XmlDoc)
        ' SqlCon must be open once MakeConnect returns, because the commands below call
        ' ExecuteNonQuery on it without opening it themselves.
        MakeConnect()
        Dim i As Integer
        Dim LotNo As String
        Dim RetPm As SqlParameter
        Dim Issueno As Long
        Try
            If DS.Tables.Count <> 0 Then
                Com = New SqlCommand
                Code = New SqlParameter
                With Com
                    .Connection = SqlCon
                    .CommandText = "sInsertTrimIssuehdr"
                    .CommandType = CommandType.StoredProcedure
                End With
                With DS.Tables("tblTrimIssueHdr").Rows(0)
                    Com.Parameters.Add("@IssuesNo", Val(.Item("IssuesNo")))
                    Com.Parameters.Add("@Finyear", Val(.Item("Finyear")))
                    Com.Parameters.Add("@UnitId", Trim(.Item("UnitId")))
                    Com.Parameters.Add("@CompanyId", Trim(.Item("CompanyId")))
                    Com.Parameters.Add("@Pupose", Trim(.Item("Pupose")))
                    Com.Parameters.Add("@IssueDt", Trim(.Item("IssueDt")))
                    ' LotNo holds the operation type here and is used only as the @OpType value.
                    LotNo = .Item("OpType")
                    Code = Com.Parameters.Add("@OpType", LotNo)
                    Code = Com.Parameters.Add("@currUnit", Val(.Item("CurrUnit")))
                    Code = Com.Parameters.Add("@CType", Trim(.Item("CType")))
                    ' @IssueNo is an input-output Int parameter. The header procedure receives the
                    ' incoming number and can write one back, and that written-back value is read
                    ' only in the "New" case.
                    RetPm = Com.Parameters.Add("@IssueNo", Val(.Item("IssueNo")))
                    RetPm.Direction = ParameterDirection.InputOutput
                    RetPm.SqlDbType = SqlDbType.Int
                    Com.ExecuteNonQuery()
                    ' Any trimmed OpType other than "New" is handled as an edit of an existing
                    ' issue.
                    If Trim(.Item("OpType")) = "New" Then
                        ' For a new issue, the number written back by the procedure becomes the
                        ' key for all detail rows. For example, if it writes 57, every detail
                        ' insert uses 57 and the method returns "57".
                        Issueno = RetPm.Value
                    Else
                        ' For an edit, the number from the incoming header is used exactly as
                        ' sent.
                        Issueno = Val(.Item("IssueNo"))
                        Com = New SqlCommand
                        Code = New SqlParameter
                        With Com
                            .Connection = SqlCon
                            .CommandText = "sUpdateTrimIssueDtl"
                            .CommandType = CommandType.StoredProcedure
                        End With
                        With DS.Tables("tblTrimIssueHdr").Rows(0)
                            ' The Type 1 call runs while the old detail rows still exist, so it
                            ' must come before sDelTrimIssueDtl removes them.
                            Com.Parameters.Add("@IssueNo", Issueno)
                            Com.Parameters.Add("@Type", 1)
                            Com.ExecuteNonQuery()
                        End With
                        Com = New SqlCommand
                        Code = New SqlParameter
                        With Com
                            .Connection = SqlCon
                            .CommandText = "sDelTrimIssueDtl"
                            .CommandType = CommandType.StoredProcedure
                        End With
                        ' Removes the issue's existing detail rows so the loop below can insert
                        ' the full new set without duplicating old lines.
                        Com.Parameters.Add("@IssueNo", Issueno)
                        Com.ExecuteNonQuery()
                    End If

                End With
                ' Detail rows are processed only when the document held more than one table. A
                ' header-only edit therefore keeps its header, loses its old detail rows, and
                ' still gets the Type 2 call.
                If DS.Tables.Count > 1 Then
                    For i = 0 To DS.Tables("tblTrimIssueDtl").Rows.Count - 1
                        With DS.Tables("tblTrimIssueDtl").Rows(i)
                            Com = New SqlCommand
                            Code = New SqlParameter
                            Com.Connection = SqlCon
                            Com.CommandText = "sInsertotherTrimIssueDtl"
                            Com.CommandType = CommandType.StoredProcedure
                            ' Each detail row is inserted with the resolved issue number.
                            ' Quantities A and B go through Val, so a blank value is sent as 0,
                            ' and Spno is always 0.
                            Com.Parameters.Add("@IssueNo", Issueno)
                            Com.Parameters.Add("@SlNo", Trim(.Item("SlNo")))
                            Com.Parameters.Add("@TrimId", Trim(.Item("TrimId")))
                            Com.Parameters.Add("@Unit", Trim(.Item("Unit")))
                            Com.Parameters.Add("@nQty", Trim(.Item("nQty")))
                            Com.Parameters.Add("@IssQtyA", Val(.Item("IssQtyA")))
                            Com.Parameters.Add("@IssQtyB", Val(.Item("IssqtyB")))
                            Com.Parameters.Add("@Spno", Val(0))
                            Com.ExecuteNonQuery()
                        End With
                    Next
                End If

            End If
            Com = New SqlCommand
            Code = New SqlParameter
            With Com
                .Connection = SqlCon
                .CommandText = "sUpdateTrimIssueDtl"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Type 2 runs after all detail inserts, for both new and edited issues, and uses the
            ' same issue number.
            With DS.Tables("tblTrimIssueHdr").Rows(0)
                Com.Parameters.Add("@IssueNo", Issueno)
                Com.Parameters.Add("@Type", 2)
                Com.ExecuteNonQuery()
            End With

            ' The issue number is returned as plain digits, which callers can tell apart from the
            ' "Error:" prefix used on failure.
            SaveTrimOtherIssues = Issueno.ToString
        Catch ex As SqlException
            SaveTrimOtherIssues = "Error:" + ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Deletes a trim issue in three steps. First sUpdateTrimIssueDtl is called with Type 1. Then
    ''' TrimGenIssUpd receives the issue number, 0, the reference number and the reference type.
    ''' Finally SDelTrimIssue removes the issue. On success no value is assigned to the result, so
    ''' the caller receives Nothing; a SqlException returns its message instead. DisposeConnect runs
    ''' in Finally on every path.
    ''' </summary>
    <WebMethod(Description:="Delete Trim Issue")> _
    Public Function DeleteTrimIssue(ByVal IssueNo As Long, ByVal lngRefNo As Long, ByVal RefType As String) As String
        Dim SqlCom As SqlCommand
        Dim Code As SqlParameter = New SqlParameter
        MakeConnect()
        Try
            SqlCom = New SqlCommand
            Code = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "SUpdateTrimIssueDtl"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlCom.Parameters.Add("@issueno", Val(IssueNo))
            SqlCom.Parameters.Add("@Type", 1)
            SqlCom.ExecuteNonQuery()
            SqlCom = New SqlCommand
            Code = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "SDelTrimIssue"
                .CommandType = CommandType.StoredProcedure
            End With
            Code = SqlCom.Parameters.Add("@IssueNo", Val(IssueNo))
            SqlDataAdap = New SqlDataAdapter(SqlCom)
            ' TrimGenIssUpd is called before the delete command executes, while the issue still
            ' exists.
            TrimGenIssUpd(Val(IssueNo), 0, lngRefNo, RefType)
            SqlCom.ExecuteNonQuery()
        Catch ex As SqlException
            DeleteTrimIssue = ex.Message
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Returns one trim issue, looked up by number, as XML from sReturnTrimIssue. It uses the same
    ''' local objects, Finally cleanup and SqlException handling as the print methods.
    ''' </summary>
    <WebMethod(Description:="Retrieve Trim Other Issues")> _
    Public Function RetTrimIssue(ByVal IssueNo As Long) As XmlDocument
        Dim DS As New DataSet("Details")
        Dim SqlDa As New SqlDataAdapter
        Dim SqlCmd As New SqlCommand
        Dim SqlPm As New SqlParameter
        Try
            MakeConnect()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "sReturnTrimIssue"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPm = SqlCmd.Parameters.Add("@Issueno", Val(IssueNo))
            SqlDa.SelectCommand = SqlCmd
            SqlDa.Fill(DS)
            RetTrimIssue = New XmlDocument
            RetTrimIssue = GetXMLDoc(DS)
            Return RetTrimIssue
        Catch sqlex As SqlException
            Debug.Write(sqlex.Message)
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
End Class
