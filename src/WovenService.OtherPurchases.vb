Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Xml


Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Saves a purchase header through kOthPurHdr, then its detail rows and tax rows, all keyed by
    ''' the purchase number that the header step yields. The number is returned as text. On a
    ''' SqlException the connection is closed and the message comes back with a trailing "~", so a
    ''' caller can tell an error from a number. Other exception types are not caught here. If the
    ''' incoming DataSet has no tables, nothing is sent and the function returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Other Purchase Save")> Public Function kOthPurSave(ByVal xmlDoc As XmlDocument) As String
        Dim ds As New DataSet("tblOtherPur")
        ' Only the DataSet that RetDataSet builds from the XML is used, so the table lookups below
        ' depend on the table names it produces, not on the name given on the line above.
        ds = RetDataSet(xmlDoc)

        Dim i As Integer

        Dim cmdComm As SqlCommand
        Dim cod As New SqlParameter
        ' The header and detail commands below set no Transaction, while the tax commands attach
        ' the sqlTran field as it stands.
        MakeConnect()

        Dim polNo As Integer
        Try
            If ds.Tables.Count <> 0 Then
                cmdComm = New SqlCommand
                cod = New SqlParameter

                With cmdComm
                    .Connection = SqlCon
                    .CommandText = "kOthPurHdr"

                    .CommandType = CommandType.StoredProcedure
                End With

                ' Only the first row of tblOthPurHdr is read, and any further header rows are
                ' ignored.
                With ds.Tables("tblOthPurHdr").Rows(0)


                    ' Val reads leading digits, so "125A" gives 125 and an empty value gives 0.
                    ' Add infers Float from the Double that Val returns, and the next two lines
                    ' make the parameter in/out and switch it to Int, so the procedure can hand a
                    ' whole number back.
                    Dim cod3 As SqlParameter = cmdComm.Parameters.Add("@PONo", Val(.Item("PONo")))
                    cod3.Direction = ParameterDirection.InputOutput
                    cod3.SqlDbType = SqlDbType.Int

                    ' Dates are passed as they are, so the parameter type follows whatever type
                    ' the column holds in the DataSet.
                    cod = cmdComm.Parameters.Add("@PODt", .Item("PoDt"))
                    cod = cmdComm.Parameters.Add("@DelDt", .Item("DelDt"))
                    cod = cmdComm.Parameters.Add("@PoType", Trim(.Item("Potype")))
                    cod = cmdComm.Parameters.Add("@VendorID", Val(.Item("VendorID")))
                    cod = cmdComm.Parameters.Add("@CompanyID", Val(.Item("CompanyID")))
                    cod = cmdComm.Parameters.Add("@PurType", Trim(.Item("PurType")))
                    cod = cmdComm.Parameters.Add("@Curr", Trim(.Item("Curr")))
                    cod = cmdComm.Parameters.Add("@TaxID", Val(.Item("TaxID")))
                    cod = cmdComm.Parameters.Add("@SurPer", Val(.Item("SurPer")))
                    cod = cmdComm.Parameters.Add("@TaxPer", Val(.Item("TaxPer")))
                    cod = cmdComm.Parameters.Add("@TaxAmt", Val(.Item("TaxAmt")))
                    cod = cmdComm.Parameters.Add("@SurAmt", Val(.Item("SurAmt")))
                    cod = cmdComm.Parameters.Add("@NetAmt", Val(.Item("NetAmt")))
                    cod = cmdComm.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    cod = cmdComm.Parameters.Add("@TotAmt", Val(.Item("TotAmt")))
                    cod = cmdComm.Parameters.Add("@ToUnit", Val(.Item("ToUnit")))
                    cod = cmdComm.Parameters.Add("@Type", Trim(.Item("Type")))

                    cod = cmdComm.Parameters.Add("@OpType", Trim(.Item("OpType")))

                    cmdComm.ExecuteNonQuery()

                    ' For "New", the number is whatever the procedure left in @PONo after
                    ' execution. For any other OpType, the client's PONo is reused. The test
                    ' compares trimmed text, so " New " also counts as new.
                    If Trim(.Item("OpType")) = "New" Then
                        polNo = cod3.Value
                    Else
                        polNo = Val(.Item("PONo"))
                    End If
                End With
                ' If tblOthPurDtl is absent, the Tables lookup returns Nothing and .Rows throws
                ' NullReferenceException. The empty Catch absorbs it, so the save goes on to the
                ' tax rows.
                Try
                    If ds.Tables("tblOthPurDtl").Rows.Count <> 0 Then
                        With ds.Tables("tblOthPurDtl")
                            For i = 0 To .Rows.Count - 1
                                cmdComm = New SqlCommand
                                cod = New SqlParameter

                                With cmdComm
                                    .Connection = SqlCon
                                    .CommandText = "kOthPurDtlsave"

                                    .CommandType = CommandType.StoredProcedure
                                End With

                                ' Every detail row is tied to polNo rather than to a number in the
                                ' row, so for a new purchase the rows are saved under the freshly
                                ' returned number.
                                cod = cmdComm.Parameters.Add("@PONo", Val(polNo))
                                cod = cmdComm.Parameters.Add("@POSLNO", Trim(.Rows(i)("POSLNO")))
                                cod = cmdComm.Parameters.Add("@TrimID", Val(.Rows(i)("TrimID")))
                                cod = cmdComm.Parameters.Add("@TSPNO", Val(.Rows(i)("TSPNO")))
                                cod = cmdComm.Parameters.Add("@Rate", Val(.Rows(i)("Rate")))
                                cod = cmdComm.Parameters.Add("@nQty", Val(.Rows(i)("nQty")))
                                cod = cmdComm.Parameters.Add("@Amount", Val(.Rows(i)("Amount")))
                                cod = cmdComm.Parameters.Add("@Unit", Trim(.Rows(i)("Unit")))
                                ' Each detail row sends its own OpType, so the procedure gets a
                                ' per-row operation that is independent of the header's.
                                cod = cmdComm.Parameters.Add("@OpType", Trim(.Rows(i)("OpType")))

                                cmdComm.ExecuteNonQuery()

                            Next
                        End With
                    End If
                Catch ex5 As NullReferenceException

                End Try
                ' HasErrors is true when any row carries an error set on the DataSet side, and
                ' then no tax row is sent. This block has no NullReferenceException handler, so an
                ' absent tblPoTaxDtl throws past the SqlException catch.
                If Not ds.Tables("tblPoTaxDtl").HasErrors Then


                    With ds.Tables("tblPoTaxDtl")
                        ' Indexing starts at 1, so row 0 of tblPoTaxDtl is not sent. A table with
                        ' three rows sends rows 1 and 2, and a one-row table sends none.
                        For i = 1 To .Rows.Count - 1
                            cmdComm = New SqlCommand
                            cod = New SqlParameter

                            With cmdComm
                                .Connection = SqlCon
                                .CommandText = "rPoTaxDtlSave"

                                .CommandType = CommandType.StoredProcedure
                                ' The command attaches whatever sqlTran holds at this point. This
                                ' method never begins or commits a transaction itself.
                                .Transaction = sqlTran
                            End With

                            cod = cmdComm.Parameters.Add("@PoNo", Val(polNo))
                            cod = cmdComm.Parameters.Add("@TaxName1", Trim(.Rows(i)("TaxName1")))
                            cod = cmdComm.Parameters.Add("@TaxName2", Trim(.Rows(i)("TaxName2")))
                            cod = cmdComm.Parameters.Add("@PoType", Trim(.Rows(i)("PoType")))

                            cod = cmdComm.Parameters.Add("@TaxPer1", Val(.Rows(i)("TaxPer1")))
                            cod = cmdComm.Parameters.Add("@TaxPer2", Val(.Rows(i)("TaxPer2")))
                            cod = cmdComm.Parameters.Add("@TaxAmt1", Val(.Rows(i)("TaxAmt1")))
                            cod = cmdComm.Parameters.Add("@TaxAmt2", Val(.Rows(i)("TaxAmt2")))
                            cod = cmdComm.Parameters.Add("@SlNo", Val(.Rows(i)("SlNo")))

                            cmdComm.ExecuteNonQuery()

                        Next
                    End With

                End If
                ' Assigning the Integer to the String result yields its decimal text, for example
                ' 42 becomes "42".
                kOthPurSave = polNo

            End If
            DisposeConnect()
        Catch ex As SqlException
            DisposeConnect()
            ' The "~" suffix marks an error message, while successful saves return digits only.
            kOthPurSave = ex.Message & "~"
        End Try

    End Function

    ''' <summary>
    ''' Loads a purchase by number through kOthPurRet into the class-level DS and returns it as XML
    ''' built by GetXMLDoc. Any exception closes the connection and is swallowed, so the caller then
    ''' receives Nothing instead of an error.
    ''' </summary>
    <WebMethod(Description:="Other Purchase Retrieve")> Public Function OthPurRet(ByVal lngPoNo As Integer) As XmlDocument

        Dim cod2 As New SqlParameter
        Dim cmdComm2 As SqlCommand

        ' DS is the class-level field, not a local, so each call replaces the DataSet that the
        ' previous call left there.
        DS = New DataSet
        MakeConnect()

        Try
            cmdComm2 = New SqlCommand
            cod2 = New SqlParameter
            With cmdComm2
                .Connection = SqlCon
                .CommandText = "kOthPurRet"
                .CommandType = CommandType.StoredProcedure
            End With
            cod2 = cmdComm2.Parameters.Add("@PONO", Val(lngPoNo))
            ' The adapter runs the command on its connection. DisposeConnect is called after Fill
            ' but before the XML conversion, which works only on the in-memory DataSet.
            SqlDataAdap = New SqlDataAdapter(cmdComm2)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim x1 As New XmlDocument
            x1 = GetXMLDoc(DS)
            OthPurRet = x1
        Catch ex As Exception
            DisposeConnect()

        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as OthPurRet, but calls kOthRetNew with the PO number as its only
    ''' input. Failures likewise yield Nothing.
    ''' </summary>
    <WebMethod(Description:="Other Retrieve New")> Public Function OthRetNew(ByVal lngPoNo As Integer) As XmlDocument

        Dim cod2 As New SqlParameter
        Dim cmdComm2 As SqlCommand

        DS = New DataSet
        MakeConnect()

        Try
            cmdComm2 = New SqlCommand
            cod2 = New SqlParameter
            With cmdComm2
                .Connection = SqlCon
                .CommandText = "kOthRetNew"
                .CommandType = CommandType.StoredProcedure
            End With
            cod2 = cmdComm2.Parameters.Add("@PONO", Val(lngPoNo))
            SqlDataAdap = New SqlDataAdapter(cmdComm2)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim x1 As New XmlDocument
            x1 = GetXMLDoc(DS)
            OthRetNew = x1
        Catch ex As Exception
            DisposeConnect()

        End Try
    End Function

    <WebMethod(Description:="Other Retrieve Edit")> Public Function OthRetEdit(ByVal lngGrNo As Integer) As XmlDocument

        Dim cod2 As New SqlParameter
        Dim cmdComm2 As SqlCommand

        DS = New DataSet
        MakeConnect()

        Try
            cmdComm2 = New SqlCommand
            cod2 = New SqlParameter
            With cmdComm2
                .Connection = SqlCon
                .CommandText = "kOthRetEdit"
                .CommandType = CommandType.StoredProcedure
            End With
            cod2 = cmdComm2.Parameters.Add("@RecNO", Val(lngGrNo))
            SqlDataAdap = New SqlDataAdapter(cmdComm2)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim x1 As New XmlDocument
            x1 = GetXMLDoc(DS)
            OthRetEdit = x1
        Catch ex As Exception
            DisposeConnect()

        End Try
    End Function

    ''' <summary>
    ''' Saves a receipt header through kOthRecHdrSave and its rows through kOthRecDtlsave, with
    ''' OthRecUpdDtl calls around them. It returns the receipt number as text, or the SqlException
    ''' message ending in "~". The commands set no Transaction.
    ''' </summary>
    <WebMethod(Description:="Other Retrieve Edit")> Public Function kOthRecSave1(ByVal xmlDoc As XmlDocument) As String
        Dim ds As New DataSet("tblFabOth")
        ds = RetDataSet(xmlDoc)

        Dim i As Integer

        Dim cmdComm As SqlCommand
        Dim cod As New SqlParameter
        MakeConnect()

        Dim polNo As Integer
        Try
            If ds.Tables.Count <> 0 Then
                cmdComm = New SqlCommand
                cod = New SqlParameter

                With cmdComm
                    .Connection = SqlCon
                    .CommandText = "kOthRecHdrSave"

                    .CommandType = CommandType.StoredProcedure
                End With

                With ds.Tables("tblOthRecHdr").Rows(0)


                    ' RecsNo, Finyear and RecNo are all sent, but only @RecNo is in/out and read
                    ' back for new receipts.
                    cod = cmdComm.Parameters.Add("@RecsNo", Val(.Item("RecsNo")))
                    cod = cmdComm.Parameters.Add("@Finyear", Val(.Item("Finyear")))
                    ' The type is set to Int after Add, because Val hands Add a Double, which
                    ' would otherwise make the parameter Float.
                    Dim cod2 As SqlParameter = cmdComm.Parameters.Add("@RecNo", Val(.Item("RecNo")))
                    cod2.Direction = ParameterDirection.InputOutput
                    cod2.SqlDbType = SqlDbType.Int

                    cod = cmdComm.Parameters.Add("@PONo", Val(.Item("PONO")))
                    cod = cmdComm.Parameters.Add("@RecDt", .Item("RecDt"))
                    cod = cmdComm.Parameters.Add("@DcDt", .Item("DcDt"))
                    cod = cmdComm.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    cod = cmdComm.Parameters.Add("@DcNo", Trim(.Item("DCNO")))
                    cod = cmdComm.Parameters.Add("@OpType", Trim(.Item("OpType")))

                    ' For an existing receipt, OthRecUpdDtl is called with 0, the row's RecNo and
                    ' PONO before the header and rows are executed. A new receipt has no number
                    ' yet and skips this call.
                    If Trim(.Item("OpType")) <> "New" Then
                        polNo = Val(.Item("RecNo"))
                        OthRecUpdDtl(polNo, 0, Val(.Item("PONO")))
                    End If

                    cmdComm.ExecuteNonQuery()
                    ' Only a new receipt takes its number from @RecNo. For other operations, polNo
                    ' already holds the row's RecNo.
                    If Trim(.Item("OpType")) = "New" Then
                        polNo = cod2.Value
                    End If

                End With
                ' As in kOthPurSave, a missing tblOthRecDtl makes the lookup return Nothing. The
                ' resulting NullReferenceException is absorbed and the method carries on.
                Try
                    If ds.Tables("tblOthRecDtl").Rows.Count <> 0 Then
                        With ds.Tables("tblOthRecDtl")
                            For i = 0 To .Rows.Count - 1
                                cmdComm = New SqlCommand
                                cod = New SqlParameter

                                With cmdComm
                                    .Connection = SqlCon
                                    .CommandText = "kOthRecDtlsave"

                                    .CommandType = CommandType.StoredProcedure
                                End With

                                ' Each row is keyed by polNo, but its PONO comes from the row
                                ' itself rather than the header.
                                cod = cmdComm.Parameters.Add("@RecNo", Val(polNo))
                                cod = cmdComm.Parameters.Add("@POSLNO", Trim(.Rows(i)("POSLNO")))
                                cod = cmdComm.Parameters.Add("@TrimID", Val(.Rows(i)("TrimID")))
                                cod = cmdComm.Parameters.Add("@RecSLNO", Val(.Rows(i)("RecSLNO")))
                                cod = cmdComm.Parameters.Add("@RecQty", Val(.Rows(i)("RecQty")))
                                cod = cmdComm.Parameters.Add("@Unit", Trim(.Rows(i)("Unit")))
                                cod = cmdComm.Parameters.Add("@PONO", Val(.Rows(i)("PONO")))
                                cod = cmdComm.Parameters.Add("@OpType", Trim(.Rows(i)("OpType")))

                                cmdComm.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex5 As NullReferenceException

                End Try
                ' The call with 1 runs for every operation except Delete. A deleted receipt
                ' therefore gets only the earlier call with 0, and a new receipt gets only this
                ' call, made with the number just returned.
                If Trim(ds.Tables("tblOthRecHdr").Rows(0)("OpType")) <> "Delete" Then
                    OthRecUpdDtl(polNo, 1, Val(ds.Tables("tblOthRecHdr").Rows(0)("PONO")))
                End If
                kOthRecSave1 = polNo

            End If
            DisposeConnect()
        Catch ex As SqlException
            DisposeConnect()
            kOthRecSave1 = ex.Message & "~"
        End Try

    End Function

End Class
