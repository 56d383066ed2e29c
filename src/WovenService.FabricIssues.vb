' Web methods and helpers for fabric issues and returns, each running stored procedures over the
' class's shared SqlCon connection. Read methods call MakeConnect, fill the shared DS data set,
' release the connection with DisposeConnect and return XML built by GetXMLDoc. kFabIssSave and
' DeleteIssue also begin a transaction and keep it in the shared sqlTran field. The helpers
' VFabUnitRetUpdDtl, VTrimUnitRetUpdDtl, IssUpdDtl, GreyIssUpdDtl and FabIssCheckStockQty neither
' open nor close anything; they enlist their commands in whatever sqlTran holds, so they must run
' while a caller's connection and transaction are live. Order-detail updates run with flag 0
' before an issue is changed or deleted and with flag 1 after it is saved.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

Imports System
Imports System.Data
Imports System.Data.SqlClient.SqlConnection
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports Microsoft.VisualBasic


Partial Public Class WovenService
    Inherits System.Web.Services.WebService


	''' <summary>
	''' Runs VFabUnitRetUpdate with the return number, a type flag and the PO number, on the
	''' caller's SqlCon inside the current sqlTran. It opens no connection of its own, so
	''' MakeConnect must already have run. The XmlDocument result is never assigned, so the call
	''' matters only for its database effect.
	''' </summary>
	Public Function VFabUnitRetUpdDtl(ByVal lngRetNO As Long, ByVal lngPono As Long, ByVal type As Integer) As XmlDocument
		Dim Sqlcmd As SqlCommand                 'sql command
		Dim Sqlprm As New SqlParameter           'sql parameter
		DS = New DataSet
		Try

			Sqlcmd = New SqlCommand
			Sqlprm = New SqlParameter
			With Sqlcmd
				.Connection = SqlCon
				.CommandText = "VFabUnitRetUpdate"
				.CommandType = CommandType.StoredProcedure
				.Transaction = sqlTran
			End With


			' Val turns each number into a Double, so SqlClient infers these parameters' SQL type
			' from a Double rather than a Long.
			Sqlprm = Sqlcmd.Parameters.Add("@RetNO", Val(lngRetNO))
			Sqlprm = Sqlcmd.Parameters.Add("@Type", type)
			Sqlprm = Sqlcmd.Parameters.Add("@Pono", Val(lngPono))
			SqlDataAdap = New SqlDataAdapter(Sqlcmd)
			Sqlcmd.ExecuteNonQuery()

		Catch ex As Exception

			' Throw with no argument rethrows with the original stack, leaving rollback and
			' reporting to the caller that owns the transaction.
			Throw

		End Try

	End Function
	Public Function VTrimUnitRetUpdDtl(ByVal lngRetNO As Long, ByVal lngPono As Long, ByVal type As String) As XmlDocument
		Dim Sqlcmd As SqlCommand                 'sql command
		Dim Sqlprm As New SqlParameter           'sql parameter
		DS = New DataSet
		Try

			Sqlcmd = New SqlCommand
			Sqlprm = New SqlParameter
			With Sqlcmd
				.Connection = SqlCon
				.CommandText = "VTrimUnitRetUpdate"
				.CommandType = CommandType.StoredProcedure
				.Transaction = sqlTran
			End With


			Sqlprm = Sqlcmd.Parameters.Add("@RetNO", Val(lngRetNO))
			Sqlprm = Sqlcmd.Parameters.Add("@Type", type)
			Sqlprm = Sqlcmd.Parameters.Add("@Pono", Val(lngPono))
			SqlDataAdap = New SqlDataAdapter(Sqlcmd)
			Sqlcmd.ExecuteNonQuery()

		Catch ex As Exception

			Throw

		End Try

	End Function
    ''' <summary>
    ''' Deletes a fabric return without beginning a transaction here: RetUpdDtl runs with flag 0
    ''' before kFabReturnDel executes. On success no value is assigned, so the caller receives
    ''' Nothing. A SqlException yields its message instead, and any other exception propagates after
    ''' Finally disposes the connection.
    ''' </summary>
    <WebMethod(Description:="Fabric Return Delete")> _
  Public Function DeleteReturn(ByVal lngRetNo As Long, ByVal lngRecNo As Long, ByVal Type As Integer) As String

        Dim Sqlcmd As SqlCommand                 'sql command
        Dim Sqlprm As New SqlParameter           'sql parameter
        MakeConnect()

        Try
            Sqlcmd = New SqlCommand
            Sqlprm = New SqlParameter
            With Sqlcmd
                .Connection = SqlCon
                .CommandText = "kFabReturnDel"
                .CommandType = CommandType.StoredProcedure
            End With

            Sqlprm = Sqlcmd.Parameters.Add("@RetNo", Val(lngRetNo))
            SqlDataAdap = New SqlDataAdapter(Sqlcmd)

            ' Flag 0 is the same value kFabIssSave passes before an existing issue is rewritten,
            ' and it runs before the return is deleted.
            RetUpdDtl(lngRetNo, 0, lngRecNo, Type)

            Sqlcmd.ExecuteNonQuery()


        Catch ex As SqlException
            Return ex.Message
        Finally
            DisposeConnect()

        End Try

    End Function

    <WebMethod(Description:="Fabric Issue New")> _
	Public Function FabIssueNew(ByVal lngWONO As Integer, ByVal WithColor As String) As XmlDocument
		Dim Sqlcmd As SqlCommand                 'sql command
		Dim Sqlprm As New SqlParameter           'sql parameter
		DS = New DataSet
		MakeConnect()
		Try


			Sqlcmd = New SqlCommand
			Sqlprm = New SqlParameter
			With Sqlcmd
				.Connection = SqlCon
				.CommandText = "kfabIssNew"
				.CommandType = CommandType.StoredProcedure
			End With


			Sqlprm = Sqlcmd.Parameters.Add("@WONO", Val(lngWONO))
			Sqlprm = Sqlcmd.Parameters.Add("@Cond", Trim(WithColor))
			SqlDataAdap = New SqlDataAdapter(Sqlcmd)
			SqlDataAdap.Fill(DS)
			' The connection is released as soon as the fill completes, so GetXMLDoc works only on
			' the in-memory DS.
			DisposeConnect()
			FabIssueNew = New XmlDocument
			FabIssueNew = GetXMLDoc(DS)
			Return FabIssueNew

		Catch ex As Exception
			DisposeConnect()
		End Try

	End Function
    ''' <summary>
    ''' Grey-fabric counterpart of FabIssueNew keyed by PO number. It handles the connection the
    ''' same way and gives the same Nothing or empty-document result on failure.
    ''' </summary>
    <WebMethod(Description:=" Grey Fabric Issue New")> _
	Public Function GreyIssueNew(ByVal lngPONO As Integer) As XmlDocument
		Dim Sqlcmd As SqlCommand                 'sql command
		Dim Sqlprm As New SqlParameter           'sql parameter
		DS = New DataSet
		MakeConnect()
		Try


			Sqlcmd = New SqlCommand
			Sqlprm = New SqlParameter
			With Sqlcmd
				.Connection = SqlCon
				.CommandText = "kGreyIssNew"
				.CommandType = CommandType.StoredProcedure
			End With


			Sqlprm = Sqlcmd.Parameters.Add("@PONO", Val(lngPONO))
			SqlDataAdap = New SqlDataAdapter(Sqlcmd)
			SqlDataAdap.Fill(DS)
			DisposeConnect()
			GreyIssueNew = New XmlDocument
			GreyIssueNew = GetXMLDoc(DS)
			Return GreyIssueNew

		Catch ex As Exception
			DisposeConnect()
		End Try

	End Function

    ''' <summary>
    ''' Saves a fabric or grey issue from XML in one transaction: header, detail rows, taka rows,
    ''' order-detail update and stock check, with a commit only at the end. It returns the issue
    ''' number as text, a SqlException's message after rollback, or Nothing if the document yields
    ''' no tables. Example: editing issue 57 with Type "Y" on PO 120 runs GreyIssUpdDtl(120, 0, 57),
    ''' saves the header and rows under 57, runs GreyIssUpdDtl(120, 1, 57), checks stock and returns
    ''' "57".
    ''' </summary>
    <WebMethod(Description:="Fabric Regular Save")> _
   Public Function kFabIssSave(ByVal xmlDoc As XmlDocument) As String
        Dim Sqlcmd As SqlCommand                 'sql command
        Dim Sqlprm As New SqlParameter           'sql parameter
        Dim dsFabIss As New DataSet("tblFabIss")
        Dim retValue As String
        Dim lngIssueNo As Integer
        dsFabIss = RetDataSet(xmlDoc)
        MakeConnect()
        ' sqlTran is a class field, not a local, so each helper called below enlists its command
        ' in this same transaction through it.
        sqlTran = SqlCon.BeginTransaction()

        Try
            Dim SqlprmIssueNo As SqlParameter
            If Not dsFabIss.Tables.Count = 0 Then

                Sqlcmd = New SqlCommand
                Sqlprm = New SqlParameter
                With Sqlcmd
                    .Connection = SqlCon
                    .CommandText = "kFabIssHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' The header comes from row 0 of tblFabIssHdr, and its PONO, WONO and Type steer
                ' every later step.
                With dsFabIss.Tables("tblFabIssHdr").Rows(0)

                    Sqlprm = Sqlcmd.Parameters.Add("@IssuesNo", Val(.Item("IssueSno")))
                    Sqlprm = Sqlcmd.Parameters.Add("@Finyear", Val(.Item("finyear")))
                    ' @IssueNo is in/out. For a new issue the procedure writes back the assigned
                    ' number, which is read only after ExecuteNonQuery returns. For an edit the
                    ' existing number is sent in.
                    SqlprmIssueNo = Sqlcmd.Parameters.Add("@IssueNo", Val(.Item("IssueNo")))
                    SqlprmIssueNo.Direction = ParameterDirection.InputOutput
                    SqlprmIssueNo.SqlDbType = SqlDbType.Int
                    Sqlprm = Sqlcmd.Parameters.Add("@PONo", Val(.Item("PONO")))
                    Sqlprm = Sqlcmd.Parameters.Add("@WONO", Val(.Item("WONO")))
                    Sqlprm = Sqlcmd.Parameters.Add("@IssueDt", .Item("IssueDt"))
                    Sqlprm = Sqlcmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    Sqlprm = Sqlcmd.Parameters.Add("@ToUnit", Trim(.Item("ToUnit")))
                    Sqlprm = Sqlcmd.Parameters.Add("@CompanyID", Trim(.Item("CompanyID")))
                    Sqlprm = Sqlcmd.Parameters.Add("@Type", Trim(.Item("Type")))
                    Sqlprm = Sqlcmd.Parameters.Add("@CurrUnit", Val(.Item("CurrUnit")))
                    Sqlprm = Sqlcmd.Parameters.Add("@CType", Trim(.Item("CType")))
                    Sqlprm = Sqlcmd.Parameters.Add("@OpType", Trim(.Item("OpType")))

                    'If operation type 
                    If Not Trim(.Item("OpType")) = "New" Then
                        ' Edit path: the issue number comes from the header, and the order's
                        ' quantities for this issue are processed with flag 0 before the header is
                        ' overwritten. Type "Y" selects the PO-based grey path; any other value
                        ' selects the work-order path.
                        lngIssueNo = Val(.Item("IssueNo"))
                        If Trim(.Item("Type")) = "Y" Then
                            GreyIssUpdDtl(Val(.Item("PONO")), 0, Val(lngIssueNo))
                        Else
                            IssUpdDtl(Val(.Item("WONO")), 0, Val(lngIssueNo))
                        End If
                    End If

                    Sqlcmd.ExecuteNonQuery()
                    If Trim(.Item("OpType")) = "New" Then
                        lngIssueNo = SqlprmIssueNo.Value

                    End If


                End With


                'Saving Challan Details Information 

                Try
                    ' If tblFabIssDtl is absent, Tables returns Nothing, and the
                    ' NullReferenceException caught below skips the detail rows instead of failing
                    ' the save. An empty table is skipped by the row count check.
                    If Not dsFabIss.Tables("tblFabIssDtl").Rows.Count = 0 Then

                        With dsFabIss.Tables("tblFabIssDtl")
                            For i As Integer = 0 To .Rows.Count - 1

                                Sqlcmd = New SqlCommand
                                Sqlprm = New SqlParameter
                                Sqlcmd.Connection = SqlCon
                                Sqlcmd.CommandText = "kFabIssDtlsave"
                                Sqlcmd.CommandType = CommandType.StoredProcedure
                                Sqlcmd.Transaction = sqlTran

                                ' Each detail row is saved under lngIssueNo, the new number for a
                                ' new issue or the header's number for an edit, so the header
                                ' command has to run first.
                                Sqlprm = Sqlcmd.Parameters.Add("@IssueNo", Val(lngIssueNo))
                                Sqlprm = Sqlcmd.Parameters.Add("@POSLNO", Val(.Rows(i).Item("POSLNO")))
                                Sqlprm = Sqlcmd.Parameters.Add("@SLNO", Val(.Rows(i).Item("SLNO")))
                                Sqlprm = Sqlcmd.Parameters.Add("@FabID", Val(.Rows(i).Item("FabID")))
                                Sqlprm = Sqlcmd.Parameters.Add("@SPNO", Val(.Rows(i).Item("SPNO")))
                                Sqlprm = Sqlcmd.Parameters.Add("@nQty", Val(.Rows(i).Item("nQty")))
                                Sqlprm = Sqlcmd.Parameters.Add("@IssQtyA", Val(.Rows(i).Item("IssQtyA")))
                                Sqlprm = Sqlcmd.Parameters.Add("@IssQtyB", Val(.Rows(i).Item("IssQtyB")))
                                Sqlprm = Sqlcmd.Parameters.Add("@LOTNo", Trim(.Rows(i).Item("LOTNo")))
                                Sqlprm = Sqlcmd.Parameters.Add("@Unit", Trim(.Rows(i).Item("Unit")))
                                Sqlprm = Sqlcmd.Parameters.Add("@BOMRECD", Val(.Rows(i).Item("BOMRECD")))
                                Sqlprm = Sqlcmd.Parameters.Add("@RowType", Trim(.Rows(i).Item("RowType")))
                                Sqlprm = Sqlcmd.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))

                                Sqlcmd.ExecuteNonQuery()

                            Next

                        End With
                    End If

                Catch ex As System.NullReferenceException
                End Try

                'Saving challan taka details 
                Try
                    ' Taka rows follow the same rule: a missing tblIssTakaDtl table is skipped
                    ' through the caught NullReferenceException.
                    If Not dsFabIss.Tables("tblIssTakaDtl").Rows.Count = 0 Then
                        With dsFabIss.Tables("tblIssTakaDtl")

                            For i As Integer = 0 To .Rows.Count - 1
                                Sqlcmd = New SqlCommand
                                Sqlprm = New SqlParameter
                                Sqlcmd.Connection = SqlCon
                                Sqlcmd.CommandText = "kFabIssTakasave"
                                Sqlcmd.CommandType = CommandType.StoredProcedure
                                Sqlcmd.Transaction = sqlTran

                                Sqlprm = Sqlcmd.Parameters.Add("@IssueNo", Val(lngIssueNo))
                                Sqlprm = Sqlcmd.Parameters.Add("@SLNO", Val(.Rows(i).Item("SLno")))
                                Sqlprm = Sqlcmd.Parameters.Add("@Shade", Trim(.Rows(i).Item("Shade")))
                                ' TotalTakka, TotalQty and TakkaSLNo are sent as trimmed text
                                ' rather than through Val, so their SQL type is inferred as a
                                ' string.
                                Sqlprm = Sqlcmd.Parameters.Add("@TotalTakka", Trim(.Rows(i).Item("TotalTakka")))
                                Sqlprm = Sqlcmd.Parameters.Add("@TotalQty", Trim(.Rows(i).Item("TotalQty")))
                                Sqlprm = Sqlcmd.Parameters.Add("@TakkaSLNo", Trim(.Rows(i).Item("TakkaSLno")))
                                Sqlprm = Sqlcmd.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                                Sqlcmd.ExecuteNonQuery()

                            Next

                        End With
                    End If
                Catch ex As System.NullReferenceException
                End Try

                ' Update the issued Qty Information in the order details 
                If Trim(dsFabIss.Tables("tblFabIsshdr").Rows(0).Item("Type")) = "Y" Then
                    ' Flag 1 runs only after all header, detail and taka rows are written. The
                    ' "tblFabIsshdr" lookup above reaches tblFabIssHdr because DataTableCollection
                    ' matches a name case-insensitively when only one table differs by case.
                    GreyIssUpdDtl(Val(dsFabIss.Tables("tblFabIssHdr").Rows(0).Item("PONO")), 1, Val(lngIssueNo))
                Else
                    IssUpdDtl(Val(dsFabIss.Tables("tblFabIssHdr").Rows(0).Item("WONO")), 1, Val(lngIssueNo))
                End If

                ' The stock check is the last step inside the transaction, so a SqlException it
                ' raises rolls back the header, rows and order updates together.
                FabIssCheckStockQty(Val(lngIssueNo))
                retValue = lngIssueNo.ToString

            End If
            ' Commit is also reached when the data set has no tables; then nothing was executed
            ' and retValue stays Nothing.
            sqlTran.Commit()

        Catch ex As SqlException
            ' Rollback undoes every step enlisted in sqlTran, and the error text is returned in
            ' place of the issue number.
            sqlTran.Rollback()

            Return ex.Message

        Finally

            Sqlprm = Nothing
            Sqlcmd = Nothing
            ' Clearing sqlTran means later helper calls on this instance do not enlist in a
            ' finished transaction.
            sqlTran = Nothing

            DisposeConnect()

        End Try

        Return retValue

    End Function

    ''' <summary>
    ''' Runs kFabIssCheckStockQty for the issue on the caller's connection and sqlTran. It is
    ''' declared without a return type and assigns no result, so it reaches the caller only through
    ''' database changes or a raised exception.
    ''' </summary>
    Public Function FabIssCheckStockQty(ByVal lngIssueNo As Integer)
        Dim Sqlcmd As SqlCommand                 'sql command
        Dim Sqlprm As New SqlParameter           'sql parameter

        Sqlcmd = New SqlCommand
        Sqlprm = New SqlParameter
        With Sqlcmd
            .Connection = SqlCon
            .CommandText = "kFabIssCheckStockQty"
            .CommandType = CommandType.StoredProcedure
            .Transaction = sqlTran

        End With

        Sqlprm = Sqlcmd.Parameters.Add("@IssueNO", Val(lngIssueNo))

        Sqlcmd.ExecuteNonQuery()


    End Function


    ''' <summary>
    ''' Runs kFabIssUpdate for a work order and issue inside the caller's sqlTran. kFabIssSave
    ''' passes 0 before an edit and 1 after saving, and DeleteIssue passes 0 before deleting. Return
    ''' IssUpdDtl returns the function's own unassigned result, Nothing, which every caller here
    ''' ignores.
    ''' </summary>
    Public Function IssUpdDtl(ByVal lngWONO As Long, ByVal Type As Integer, _
                               ByVal lngIssueNo As Integer) As XmlDocument
        Dim Sqlcmd As SqlCommand                 'sql command
        Dim Sqlprm As New SqlParameter           'sql parameter
        DS = New DataSet

        Try

            Sqlcmd = New SqlCommand
            Sqlprm = New SqlParameter
            With Sqlcmd
                .Connection = SqlCon
                .CommandText = "kFabIssUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran

            End With

            Sqlprm = Sqlcmd.Parameters.Add("@WONO", Val(lngWONO))
            Sqlprm = Sqlcmd.Parameters.Add("@IntType", Val(Type))
            Sqlprm = Sqlcmd.Parameters.Add("@IssueNo", Val(lngIssueNo))

            Sqlcmd.ExecuteNonQuery()

            Return IssUpdDtl
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' PO-based counterpart of IssUpdDtl, used when the header's Type is "Y". It calls
    ''' kGreyIssUpdate with the same flag convention and needs the same open connection and sqlTran.
    ''' </summary>
    Public Function GreyIssUpdDtl(ByVal lngPONO As Long, ByVal Type As Integer, _
                               ByVal lngIssueNo As Integer) As XmlDocument
        Dim Sqlcmd As SqlCommand                 'sql command
        Dim Sqlprm As New SqlParameter           'sql parameter
        DS = New DataSet

        Try

            Sqlcmd = New SqlCommand
            Sqlprm = New SqlParameter
            With Sqlcmd
                .Connection = SqlCon
                .CommandText = "kGreyIssUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran

            End With

            Sqlprm = Sqlcmd.Parameters.Add("@PONO", Val(lngPONO))
            Sqlprm = Sqlcmd.Parameters.Add("@IntType", Val(Type))
            Sqlprm = Sqlcmd.Parameters.Add("@IssueNo", Val(lngIssueNo))

            Sqlcmd.ExecuteNonQuery()

            Return GreyIssUpdDtl
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns the stored issue for editing as XML; on an error the function
    ''' returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Fabric Issue Edit")> _
   Public Function FabIssEdit(ByVal lngIssueNo As Long) As XmlDocument
        ' The shared DS is replaced and filled by kFabIssEdit, and the connection is released
        ' before GetXMLDoc converts the tables.
        Dim Sqlcmd As SqlCommand                 'sql command
        Dim Sqlprm As New SqlParameter           'sql parameter
        DS = New DataSet
        MakeConnect()
        Try
            Sqlcmd = New SqlCommand
            Sqlprm = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With Sqlcmd
                .Connection = SqlCon
                .CommandText = "kFabIssEdit"
                .CommandType = CommandType.StoredProcedure
            End With

            Sqlprm = Sqlcmd.Parameters.Add("@IssueNO", Val(lngIssueNo))

            SqlDataAdap = New SqlDataAdapter(Sqlcmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            FabIssEdit = New XmlDocument
            FabIssEdit = GetXMLDoc(DS)
            Return FabIssEdit


        Catch ex As Exception
            DisposeConnect()
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Grey counterpart of FabIssEdit using kGreyIssEdit. Like it, any exception disposes the
    ''' connection and returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Fabric Issue Edit")> _
  Public Function GreyIssEdit(ByVal lngIssueNo As Long) As XmlDocument
        Dim Sqlcmd As SqlCommand                 'sql command
        Dim Sqlprm As New SqlParameter           'sql parameter
        DS = New DataSet
        MakeConnect()
        Try
            Sqlcmd = New SqlCommand
            Sqlprm = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With Sqlcmd
                .Connection = SqlCon
                .CommandText = "kGreyIssEdit"
                .CommandType = CommandType.StoredProcedure
            End With

            Sqlprm = Sqlcmd.Parameters.Add("@IssueNO", Val(lngIssueNo))

            SqlDataAdap = New SqlDataAdapter(Sqlcmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            GreyIssEdit = New XmlDocument
            GreyIssEdit = GetXMLDoc(DS)
            Return GreyIssEdit


        Catch ex As Exception
            DisposeConnect()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Deletes an issue in one transaction. IssUpdDtl with flag 0 runs for the work order before
    ''' kFabIssueDel, so both commit or roll back together. Only the work-order path is used here,
    ''' never the grey one. It returns Nothing on success or a SqlException's message after
    ''' rollback.
    ''' </summary>
    <WebMethod(Description:="Fabric Issue Delete")> _
Public Function DeleteIssue(ByVal lngIssNo As Long, ByVal lngWONo As Long) As String
        Dim Sqlcmd As SqlCommand                 'sql command
        Dim Sqlprm As New SqlParameter           'sql parameter
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction()

        Try
            Sqlcmd = New SqlCommand
            Sqlprm = New SqlParameter
            With Sqlcmd
                .Connection = SqlCon
                .CommandText = "kFabIssueDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            Sqlprm = Sqlcmd.Parameters.Add("@IssueNo", Val(lngIssNo))
            SqlDataAdap = New SqlDataAdapter(Sqlcmd)
            ' This runs before the delete command executes, and both enlist in the sqlTran begun
            ' above.
            IssUpdDtl(lngWONo, 0, lngIssNo)

            Sqlcmd.ExecuteNonQuery()

            sqlTran.Commit()

        Catch ex As SqlException
            sqlTran.Rollback()
            Return ex.Message
        Finally
            Sqlprm = Nothing
            Sqlcmd = Nothing
            sqlTran = Nothing
            DisposeConnect()

        End Try
    End Function

End Class
