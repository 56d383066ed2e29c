' Implements web service methods that save, read and delete work-order instructions and shipping
' "endorsement" documents by calling SQL Server stored procedures, exchanging data with callers as
' XML. The read methods all follow one pattern: MakeConnect, run a procedure through
' SqlDataAdap.Fill, convert the filled DataSet with GetXMLDoc, and call DisposeConnect in Finally.
' The save and delete methods share one transaction across several procedure calls so a failed
' step undoes the earlier ones. bEndorsSave ends with bDocUpdate "+" and bEndorsDel starts with
' bDocUpdate "-", so the two are meant to run as a matched pair. Every method except bEndorsSave
' uses the class-level SqlCon and sqlTran, so calls must not overlap on one instance.
Imports System.Xml
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Data.OleDb
Imports System.Management

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region " Declaration & functions "

#End Region

    ''' <summary>
    ''' Replaces the instructions of one work order and type: it deletes the existing rows with
    ''' rWoInsDel, then inserts each row of tblInstHdr with kInstSave. Both steps run in one
    ''' transaction. A SqlException is rolled back and its message is returned. Other exceptions are
    ''' not caught here and reach the caller after Finally has run.
    ''' </summary>
    <WebMethodAttribute(Description:="Instruction  Save")> _
    Public Function InstSave(ByVal xmlDoc As XmlDocument) As String

        Dim sqlcomm As SqlCommand
        Dim prmCommand As SqlParameter = New SqlParameter
        Dim dsInstHdr As DataSet = New DataSet("InstDtl")
        dsInstHdr = RetDataSet(xmlDoc)
        Dim dtbtable As DataTable
        Dim i As Integer
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            ' When tblInstHdr has no rows, nothing is deleted or inserted, and the empty
            ' transaction is still committed.
            If dsInstHdr.Tables("tblInstHdr").Rows.Count <> 0 Then
                dtbtable = dsInstHdr.Tables("tblInstHdr")
                sqlcomm = New SqlCommand()
                prmCommand = New SqlParameter()
                sqlcomm.Connection = SqlCon
                sqlcomm.CommandText = "rWoInsDel"
                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Transaction = sqlTran
                ' The delete takes WONO and Type from row 0 only, so every row is expected to
                ' share them. For example, rows for WO 15 and type "A" first clear all of WO
                ' 15/"A" and then insert each row again, which makes the save a full replace
                ' rather than a merge.
                prmCommand = sqlcomm.Parameters.Add("@WONo", Val(dtbtable.Rows(0)("WONO")))
                prmCommand = sqlcomm.Parameters.Add("@Type", Trim(dtbtable.Rows(0)("Type")))
                sqlcomm.ExecuteNonQuery()
                ' Each row is inserted with its own WONO, SLNO, Ins1, Ins2 and Type, using a new
                ' command on the same connection and transaction.
                For i = 0 To dtbtable.Rows.Count - 1
                    sqlcomm = New SqlCommand()
                    prmCommand = New SqlParameter()
                    sqlcomm.Connection = SqlCon
                    sqlcomm.CommandText = "kInstSave"
                    sqlcomm.CommandType = CommandType.StoredProcedure
                    sqlcomm.Transaction = sqlTran
                    ' Val turns the column value into a Double, and unreadable text becomes 0. The
                    ' Add(name, value) overload infers the SQL type from that value.
                    prmCommand = sqlcomm.Parameters.Add("@WONo", Val(dtbtable.Rows(i)("WONO")))
                    prmCommand = sqlcomm.Parameters.Add("@SLNo", Val(dtbtable.Rows(i)("SLNO")))
                    prmCommand = sqlcomm.Parameters.Add("@Ins1", Trim(dtbtable.Rows(i)("Ins1")))
                    prmCommand = sqlcomm.Parameters.Add("@Ins2", Trim(dtbtable.Rows(i)("Ins2")))
                    prmCommand = sqlcomm.Parameters.Add("@Type", Trim(dtbtable.Rows(i)("Type")))
                    sqlcomm.ExecuteNonQuery()
                Next
                dtbtable = Nothing
            End If
            ' The commit happens only after the delete and every insert have succeeded, so a
            ' failure partway leaves the old instructions unchanged.
            sqlTran.Commit()
        Catch sql As SqlException
            ' The rollback discards the delete as well, so the earlier instruction rows survive a
            ' failed insert.
            sqlTran.Rollback()
            Return sql.Message
        Finally
            prmCommand = Nothing
            sqlcomm = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Returns the instructions for a work order and type from kInstRet, as XML built by GetXMLDoc
    ''' from the filled DataSet. It takes no transaction because it only reads.
    ''' </summary>
    <WebMethodAttribute(Description:="Instruction Details To Get")> _
    Public Function InstRet(ByVal lngWONO As Integer, ByVal strType As String) As XmlDocument

        Dim sqlcomm As SqlCommand
        Dim prmCommand As SqlParameter = New SqlParameter
        DS = New DataSet()
        MakeConnect()
        Try
            sqlcomm = New SqlCommand
            prmCommand = New SqlParameter
            With sqlcomm
                .Connection = SqlCon
                .CommandText = "kInstRet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' The Integer is passed through Val, so the parameter goes to SQL as a floating value,
            ' and the procedure converts it.
            prmCommand = sqlcomm.Parameters.Add("@WONO", Val(lngWONO))
            prmCommand = sqlcomm.Parameters.Add("@Type", Trim(strType))

            SqlDataAdap = New SqlDataAdapter(sqlcomm)
            SqlDataAdap.Fill(DS)
            ' The connection is disposed in the Finally block on every path. On failure the exception is
            ' passed on to the caller.
            Dim xmlDoc As XmlDocument
            xmlDoc = New XmlDocument()
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Returns the list that kLoadComp produces, as XML. The procedure takes no parameters.
    ''' </summary>
    <WebMethodAttribute(Description:="Load Components")> _
    Public Function LoadComp() As XmlDocument
        Dim sqlcomm As SqlCommand
        Dim prmCommand As SqlParameter = New SqlParameter
        DS = New DataSet()
        MakeConnect()
        Try
            sqlcomm = New SqlCommand
            prmCommand = New SqlParameter
            With sqlcomm
                .Connection = SqlCon
                .CommandText = "kLoadComp"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlDataAdap = New SqlDataAdapter(sqlcomm)
            SqlDataAdap.Fill(DS)
            ' As in InstRet, a failure is passed on to the caller.
            Dim xmlDoc As XmlDocument
            xmlDoc = New XmlDocument()
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Returns colour and size data for an order from bDocColorSizeRet, as XML. Optype and StrCond
    ''' are trimmed and passed through unchanged, so the procedure alone decides what they select.
    ''' </summary>
    <WebMethodAttribute(Description:="Color & Size Details to Get")> _
    Public Function bDocColorSizeRet(ByVal lngOrderid As Long, ByVal Optype As String, ByVal StrCond As String) As XmlDocument

        Dim sqlcomm As SqlCommand
        Dim prmCommand As SqlParameter = New SqlParameter
        DS = New DataSet()
        MakeConnect()
        Try
            sqlcomm = New SqlCommand
            prmCommand = New SqlParameter
            With sqlcomm
                .Connection = SqlCon
                .CommandText = "bDocColorSizeRet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' lngOrderid becomes a Double through Val, and the parameter type is inferred from
            ' that.
            prmCommand = sqlcomm.Parameters.Add("@Orderid", Val(lngOrderid))
            prmCommand = sqlcomm.Parameters.Add("@Optype", Trim(Optype))
            prmCommand = sqlcomm.Parameters.Add("@StrCond", Trim(StrCond))

            SqlDataAdap = New SqlDataAdapter(sqlcomm)
            SqlDataAdap.Fill(DS)
            Dim xmlDoc As XmlDocument
            xmlDoc = New XmlDocument()
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Returns assortment data for one order within one document from bDocAssort, as XML. It takes
    ''' its keys straight from the two Long arguments.
    ''' </summary>
    <WebMethodAttribute(Description:="Color & Size Details to Get")> _
    Public Function bDocColSizeRet(ByVal lngOrderid As Long, ByVal lngDocid As Long) As XmlDocument

        Dim sqlcomm As SqlCommand
        Dim prmCommand As SqlParameter = New SqlParameter
        DS = New DataSet()
        MakeConnect()
        Try
            sqlcomm = New SqlCommand
            prmCommand = New SqlParameter
            With sqlcomm
                .Connection = SqlCon
                .CommandText = "bDocAssort"
                .CommandType = CommandType.StoredProcedure
            End With
            prmCommand = sqlcomm.Parameters.Add("@Orderid", Val(lngOrderid))
            prmCommand = sqlcomm.Parameters.Add("@DocId", Val(lngDocid))

            SqlDataAdap = New SqlDataAdapter(sqlcomm)
            SqlDataAdap.Fill(DS)
            Dim xmlDoc As XmlDocument
            xmlDoc = New XmlDocument()
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception
        Finally
            DisposeConnect()
        End Try
    End Function


    ''' <summary>
    ''' Deletes an endorsement document in one transaction: it first reverses the document's effect
    ''' with bDocUpdate "-", then removes it with bDocDelete. A SqlException from either call rolls
    ''' both back and its message is returned.
    ''' </summary>
    <WebMethodAttribute(Description:="Endors Details to Delete")> _
    Public Function bEndorsDel(ByVal lngDocid As Long, ByVal Optype As String) As String

        Dim sqlcomm As SqlCommand
        Dim prmCommand As SqlParameter = New SqlParameter
        Try
            MakeConnect()
            ' The transaction goes into the class-level sqlTran, which the nested Try and the
            ' Finally block also reach.
            sqlTran = SqlCon.BeginTransaction()

            sqlcomm = New SqlCommand
            prmCommand = New SqlParameter

            ' Runs bDocUpdate with "-" before the delete, the reverse of the "+" call made at the
            ' end of bEndorsSave. A failure here, other than a NullReferenceException, stops the delete.
            Try
                sqlcomm = New SqlCommand
                prmCommand = New SqlParameter
                sqlcomm.Connection = SqlCon
                sqlcomm.CommandText = "bDocUpdate"
                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Transaction = sqlTran
                prmCommand = sqlcomm.Parameters.Add("@DocId", Val(lngDocid))
                prmCommand = sqlcomm.Parameters.Add("@Optype", "-")
                sqlcomm.ExecuteNonQuery()
            Catch e As NullReferenceException
            Catch ex As Exception
                Throw
            End Try

            sqlcomm = New SqlCommand
            prmCommand = New SqlParameter
            With sqlcomm
                .Connection = SqlCon
                .CommandText = "bDocDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' Optype is passed untrimmed, unlike in the other methods, so it must match what
            ' bDocDelete expects exactly.
            prmCommand = sqlcomm.Parameters.Add("@Optype", Optype)
            prmCommand = sqlcomm.Parameters.Add("@DocId", Val(lngDocid))
            sqlcomm.ExecuteNonQuery()
            ' The commit comes only after both procedures succeed, so the "-" adjustment never
            ' stays without the delete.
            sqlTran.Commit()
        Catch sql As SqlException
            sqlTran.Rollback()
            Return sql.Message
        Finally
            sqlTran = Nothing
            sqlcomm = Nothing
            prmCommand = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Has no WebMethod attribute, so ASMX does not expose it to callers. It runs bDocUpdate on the
    ''' current SqlCon with no transaction and does not open or close the connection itself.
    ''' </summary>
    Public Function bEndorsUpdate(ByVal lngDocid As Long, ByVal Optype As String) As String

        Dim sqlcomm As SqlCommand
        Dim prmCommand As SqlParameter = New SqlParameter
        Try

            sqlcomm = New SqlCommand
            prmCommand = New SqlParameter
            With sqlcomm
                .Connection = SqlCon
                .CommandText = "bDocUpdate"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Stored procedure parameters are bound by name, so adding @Optype before @DocId does
            ' not matter.
            prmCommand = sqlcomm.Parameters.Add("@Optype", Optype)
            prmCommand = sqlcomm.Parameters.Add("@DocId", Val(lngDocid))
            sqlcomm.ExecuteNonQuery()
        Catch sql As SqlException
            Return sql.Message
        Finally
            sqlcomm = Nothing
            prmCommand = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Returns an endorsement document by DocId from SH_bDocRet, as XML. This is the read
    ''' counterpart of what bEndorsSave writes.
    ''' </summary>
    <WebMethodAttribute(Description:="Endorsment Details To Get")> _
    Public Function bEndorsRet(ByVal lngDocId As Long) As XmlDocument
        Dim sqlcomm As SqlCommand
        Dim prmCommand As SqlParameter = New SqlParameter
        DS = New DataSet()
        MakeConnect()
        Try
            sqlcomm = New SqlCommand
            prmCommand = New SqlParameter
            With sqlcomm
                .Connection = SqlCon
                .CommandText = "SH_bDocRet"
                .CommandType = CommandType.StoredProcedure
            End With
            prmCommand = sqlcomm.Parameters.Add("@DocId", Val(lngDocId))
            SqlDataAdap = New SqlDataAdapter(sqlcomm)
            SqlDataAdap.Fill(DS)

            Dim xmlDoc As XmlDocument
            xmlDoc = New XmlDocument()
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception

        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Saves an endorsement document from XML in one transaction. It writes the header with
    ''' bDocHdrInsert, then the linked orders, then one colour row per order/row group with sizes
    ''' under each, and finally applies bDocUpdate "+". It returns the DocId as text on success, or
    ''' the exception message after a rollback.
    ''' </summary>
    <WebMethodAttribute(Description:="Endors Save")> _
    Public Function bEndorsSave(ByVal xmlDoc As XmlDocument) As String
        Dim sqlcomm As SqlCommand
        Dim prmCommand As SqlParameter = New SqlParameter
        Dim result As String
        Dim ds As DataSet
        Dim i As Integer
        Dim j As Long
        Dim lOrderid As Integer
        Dim lngDocid As Integer
        ' This local transaction hides the class-level sqlTran, so the transaction belongs to this
        ' call alone.
        Dim sqlTran As SqlTransaction

        ds = New DataSet()

        ' cnvtToDs supplies the tables tblDocHdr, tblDocOrder and tblDocDtl that the code below
        ' reads by name.
        ds = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()

            Dim dtrow As DataRow, dttable As DataTable
            Dim l As Long, m As DataRow
            ' With no tables at all, nothing is written, the empty transaction commits, and the
            ' method returns lngDocid's default of 0.
            If ds.Tables.Count <> 0 Then
                sqlcomm = New SqlCommand
                prmCommand = New SqlParameter
                With sqlcomm
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "bDocHdrInsert"
                    .Transaction = sqlTran
                End With
                ' The header is taken from the first tblDocHdr row only, and Optype decides
                ' between insert and update.
                dtrow = ds.Tables("tblDocHdr").Rows(0)
                prmCommand = sqlcomm.Parameters.Add("@CompanyId", Val((dtrow("CompanyId"))))
                prmCommand = sqlcomm.Parameters.Add("@BuyerId", Val((dtrow("BuyerId"))))
                prmCommand = sqlcomm.Parameters.Add("@DcDt", (dtrow("DcDt")))
                prmCommand = sqlcomm.Parameters.Add("@ConsId", Val((dtrow("ConsId"))))
                prmCommand = sqlcomm.Parameters.Add("@NotifyId", Trim(dtrow("NotifyId")))
                prmCommand = sqlcomm.Parameters.Add("@Content", Trim(dtrow("Content")))
                prmCommand = sqlcomm.Parameters.Add("@PayTerms", Trim(dtrow("PayTerms")))
                prmCommand = sqlcomm.Parameters.Add("@Source", Trim(dtrow("Source")))
                prmCommand = sqlcomm.Parameters.Add("@TotalQty", Val((dtrow("TotalQty"))))
                prmCommand = sqlcomm.Parameters.Add("@TotalCart", Trim(dtrow("TotalCart")))
                prmCommand = sqlcomm.Parameters.Add("@HangerInv", Trim(dtrow("HangerInv")))
                prmCommand = sqlcomm.Parameters.Add("@Commission", Val((dtrow("Commission"))))
                prmCommand = sqlcomm.Parameters.Add("@GrossWgt", Val((dtrow("GrossWgt"))))
                prmCommand = sqlcomm.Parameters.Add("@NetWgt", Val((dtrow("NetWgt"))))
                prmCommand = sqlcomm.Parameters.Add("@CartDim", Trim((dtrow("CartDim"))))
                prmCommand = sqlcomm.Parameters.Add("@Remarks", Trim((dtrow("Remarks"))))
                prmCommand = sqlcomm.Parameters.Add("@RdDt", (dtrow("RdDt")))
                prmCommand = sqlcomm.Parameters.Add("@ShipDt", (dtrow("ShipDt")))
                prmCommand = sqlcomm.Parameters.Add("@VesselDt", (dtrow("VesselDt")))
                prmCommand = sqlcomm.Parameters.Add("@Optype", Trim(dtrow("Optype")))
                prmCommand = sqlcomm.Parameters.Add("@OrderDtls", Trim(dtrow("OrderDtls")))
                ' @DocId is added last so that prmCommand still refers to it after
                ' ExecuteNonQuery. It is InputOutput and Int so the procedure can write back the
                ' new id.
                prmCommand = sqlcomm.Parameters.Add("@DocId", Val((dtrow("DocId"))))
                prmCommand.Direction = ParameterDirection.InputOutput
                prmCommand.SqlDbType = SqlDbType.Int
                sqlcomm.ExecuteNonQuery()
                ' For "New", the id generated by the procedure is read from the parameter.
                ' Otherwise the id sent by the caller is kept. For example, Optype "New" with
                ' DocId 0 might come back as 1042, and every later insert then uses 1042.
                If Trim(dtrow("Optype")) = "New" Then
                    lngDocid = prmCommand.Value
                Else
                    lngDocid = Val(dtrow("DocId"))
                End If
                dtrow = Nothing
                Try
                    ' If tblDocOrder is missing, Tables returns Nothing and .Rows raises
                    ' NullReferenceException, which is caught so the order step is skipped and the
                    ' save carries on.
                    If ds.Tables("tblDocOrder").Rows.Count <> 0 Then
                        dttable = ds.Tables("tblDocOrder")
                        For i = 0 To dttable.Rows.Count() - 1
                            sqlcomm = New SqlCommand
                            prmCommand = New SqlParameter
                            sqlcomm.Connection = SqlCon
                            sqlcomm.CommandText = "bDocOrderInsert"
                            sqlcomm.CommandType = CommandType.StoredProcedure
                            sqlcomm.Transaction = sqlTran
                            ' Each order row is linked to the header through lngDocid, with its
                            ' SLNO and OrderId.
                            prmCommand = sqlcomm.Parameters.Add("@DocId", Val(lngDocid))
                            prmCommand = sqlcomm.Parameters.Add("@SLNO", Val(dttable.Rows(i)("SLNO")))
                            prmCommand = sqlcomm.Parameters.Add("@OrderId", Val(dttable.Rows(i)("OrderId")))
                            sqlcomm.ExecuteNonQuery()
                        Next
                        dttable = Nothing
                    End If
                Catch e As NullReferenceException
                End Try
                Try
                    If ds.Tables("tblDocDtl").Rows.Count <> 0 Then
                        l = 0
                        ' j starts at 0 and is advanced only at the end of each pass. l and
                        ' lOrderid hold the RowNo and OrderId of the last colour row written, and
                        ' both start at 0.
                        Do While (j <= ds.Tables("tblDocDtl").Rows.Count - 1)
                            m = ds.Tables("tblDocDtl").Rows(j)
                            ' A colour row is written only when RowNo or OrderId differs from the
                            ' previous group, so detail rows must arrive grouped. For example,
                            ' rows (RowNo 1, Order 5), (1, 5), (2, 5) write colour rows for the
                            ' first and third rows and size rows for all three. The first row
                            ' writes a colour row unless its RowNo and OrderId are both 0.
                            If l <> m("RowNo") Or lOrderid <> Val(m("Orderid")) Then
                                sqlcomm = New SqlCommand
                                prmCommand = New SqlParameter
                                sqlcomm.Connection = SqlCon
                                sqlcomm.CommandText = "SH_bDocColorInsert"
                                sqlcomm.CommandType = CommandType.StoredProcedure
                                sqlcomm.Transaction = sqlTran
                                prmCommand = sqlcomm.Parameters.Add("@DocId", Val(lngDocid))
                                prmCommand = sqlcomm.Parameters.Add("@OrderId", Val(m("OrderId")))
                                prmCommand = sqlcomm.Parameters.Add("@Color", Trim(m("Color")))
                                prmCommand = sqlcomm.Parameters.Add("@ColorSlno", Val(m("ColorSlno")))
                                prmCommand = sqlcomm.Parameters.Add("@RowNo", Val(m("RowNo")))
                                ' The colour row takes the group total from TotRowQty, while each
                                ' size row below takes its own EndorsQty.
                                prmCommand = sqlcomm.Parameters.Add("@TotQty", Val(m("TotRowQty")))
                                prmCommand = sqlcomm.Parameters.Add("@Rate", Val(m("Rate")))
                                prmCommand = sqlcomm.Parameters.Add("@CountryId", Val(m("CountryId")))
                                prmCommand = sqlcomm.Parameters.Add("@Dest", Trim(m("Dest")))
                                prmCommand = sqlcomm.Parameters.Add("@ShipMode", Trim(m("ShipMode")))
                                prmCommand = sqlcomm.Parameters.Add("@NoofCtn", Trim(m("NoofCtn")))
                                sqlcomm.ExecuteNonQuery()
                                ' The key is recorded only after the insert succeeds, so the rows
                                ' that follow in the same group skip the colour insert.
                                l = Val(m("RowNo"))
                                lOrderid = Val(m("Orderid"))
                            End If
                            ' Every detail row produces a size row, whether or not a colour row
                            ' was written for it.
                            sqlcomm = New SqlCommand
                            prmCommand = New SqlParameter
                            sqlcomm.Connection = SqlCon
                            sqlcomm.CommandText = "bDocSizeInsert"
                            sqlcomm.CommandType = CommandType.StoredProcedure
                            sqlcomm.Transaction = sqlTran
                            prmCommand = sqlcomm.Parameters.Add("@DocId", Val(lngDocid))
                            prmCommand = sqlcomm.Parameters.Add("@OrderId", Val(m("OrderId")))
                            prmCommand = sqlcomm.Parameters.Add("@Color", Trim(m("Color")))
                            prmCommand = sqlcomm.Parameters.Add("@ColorSlno", Val(m("ColorSlno")))
                            prmCommand = sqlcomm.Parameters.Add("@RowNo", Val(m("RowNo")))
                            prmCommand = sqlcomm.Parameters.Add("@nQty", Val(m("EndorsQty")))
                            prmCommand = sqlcomm.Parameters.Add("@SizeSlno", Val(m("SizeSlno")))
                            prmCommand = sqlcomm.Parameters.Add("@Colno", Val(m("ColNo")))
                            prmCommand = sqlcomm.Parameters.Add("@ASize", Trim(m("ASize")))
                            sqlcomm.ExecuteNonQuery()
                            ' Clearing m has no effect on the loop. The loop ends when j passes
                            ' the last row index.
                            j = j + 1
                            m = Nothing
                        Loop
                    End If
                Catch e As NullReferenceException
                End Try
                ' Runs bDocUpdate with "+" only after the orders, colours and sizes are written.
                ' A failure here, other than a NullReferenceException, rolls the transaction back.
                Try
                    sqlcomm = New SqlCommand
                    prmCommand = New SqlParameter
                    sqlcomm.Connection = SqlCon
                    sqlcomm.CommandText = "bDocUpdate"
                    sqlcomm.CommandType = CommandType.StoredProcedure
                    sqlcomm.Transaction = sqlTran
                    prmCommand = sqlcomm.Parameters.Add("@DocId", Val(lngDocid))
                    prmCommand = sqlcomm.Parameters.Add("@Optype", "+")
                    sqlcomm.ExecuteNonQuery()
                Catch e As NullReferenceException
                Catch ex As Exception
                    Throw
                End Try
            End If
            ' The commit comes only after the header, orders, details and the "+" update have all
            ' succeeded.
            sqlTran.Commit()
            ' The Integer id is returned as a String, for example 1042 becomes "1042", so callers
            ' tell success from failure by whether the text is numeric.
            Return lngDocid
        Catch ex As Exception
            ' Any exception, including a SqlException or one rethrown from the bDocUpdate step,
            ' rolls back every write of this call and returns the exception message.
            sqlTran.Rollback()
            result = ex.Message
            Return result
        Finally
            ' DisposeConnect runs on both the success and failure paths, after the return value
            ' has been set.
            DisposeConnect()
            sqlTran = Nothing
            sqlcomm = Nothing
            prmCommand = Nothing
            ds = Nothing
        End Try
    End Function

End Class
