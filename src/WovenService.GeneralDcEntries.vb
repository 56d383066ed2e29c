' Saves and reads general DC entries and regenerates BOM quantities in SQL Server, using stored
' procedures and built query text. Every method runs on the class-level SqlCon connection, which
' MakeConnect opens and DisposeConnect closes. The writing methods also start a class-level
' sqlTran transaction. The private helpers RegenFabricBOM, RegenerateFabric and GetAssQty open
' neither the connection nor the transaction, so they can only be called while a caller holds
' both. RegenerateWOBOM and RegenerateOrderWise first run a fabric regeneration procedure. They
' then recompute each trim quantity from piece counts, consumption and divisor, and write the
' results back, so the whole run commits together or rolls back together.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Web
Imports System.Math
Imports System.IO
Imports System.Security.Cryptography

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "File Generation"

    ''' <summary>
    ''' Expects RetDataSet to turn the XML into a DataSet whose table 0, row 0 holds the header
    ''' fields and whose table 1 holds the detail rows. Header and details run in one transaction,
    ''' so a SqlException rolls both back and returns the error text. On success the return value is
    ''' never assigned, so the caller receives Nothing. Other exception types are not caught here,
    ''' but Finally still disposes the connection.
    ''' </summary>
    <WebMethod(Description:="General Dc Entry Save")> _
    Public Function GeneralDcEntrySave(ByVal xmlDoc As XmlDocument) As String
        Dim sqlCmd As New SqlCommand
        Dim sqlPar As SqlParameter
        Dim sqlParOut As SqlParameter
        Dim lngDcOutNo As Long
        Dim DsData As DataSet
        DsData = New DataSet
        DsData = RetDataSet(xmlDoc)
        Try
            Dim RowIndex As Integer
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            sqlCmd = New SqlCommand
            With sqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "GeneralDcEntryHdrTbl"
                .Transaction = sqlTran
            End With
            With DsData.Tables(0).Rows(0)
                ' @DcOutNo is both sent and read back. Setting SqlDbType to Int after Add replaces
                ' the Double type that the Val result would otherwise give the parameter.
                sqlParOut = sqlCmd.Parameters.Add("@DcOutNo", Val(.Item("DcOutNo")))
                sqlParOut.Direction = ParameterDirection.InputOutput
                sqlParOut.SqlDbType = SqlDbType.Int
                sqlPar = sqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                sqlPar = sqlCmd.Parameters.Add("@DcOutDt", Trim(.Item("DcOutDt")))
                sqlPar = sqlCmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                sqlPar = sqlCmd.Parameters.Add("@VendorId", Val(.Item("VendorId")))
                sqlPar = sqlCmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                sqlPar = sqlCmd.Parameters.Add("@Ret", Trim(.Item("Ret")))
                sqlPar = sqlCmd.Parameters.Add("@IsProcess", Val(.Item("IsProcess")))
                sqlPar = sqlCmd.Parameters.Add("@ProcDesc", Val(.Item("ProcDesc")))
                sqlPar = sqlCmd.Parameters.Add("@Type", Trim(.Item("Type")))
                sqlPar = sqlCmd.Parameters.Add("@Department", Trim(.Item("Department")))
                sqlPar = sqlCmd.Parameters.Add("@SDcOutNo", Val(.Item("SDcOutNo")))
                sqlPar = sqlCmd.Parameters.Add("@CnclRmark", Trim(.Item("CnclRmark")))
                sqlCmd.ExecuteNonQuery()
                ' The output value can only be read after ExecuteNonQuery. It becomes the header
                ' key written into every detail row below.
                lngDcOutNo = sqlParOut.Value
            End With
            ' A Delete operation only calls the header procedure, and any detail rows in table 1
            ' are ignored.
            If DsData.Tables(0).Rows(0).Item("OpType") <> "Delete" Then
                sqlCmd = New SqlCommand
                With sqlCmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "GeneralDcEntryDtlTbl"
                    .Transaction = sqlTran
                End With
                With DsData.Tables(1)
                    For RowIndex = 0 To .Rows.Count - 1
                        sqlPar = New SqlParameter
                        ' Each detail row takes its key from the header procedure's output rather
                        ' than from the XML, so it always points at the header just written.
                        sqlPar = sqlCmd.Parameters.Add("@DcOutNo", Val(lngDcOutNo))
                        sqlPar = sqlCmd.Parameters.Add("@OutSNo", Val(.Rows(RowIndex).Item("OutSNo")))
                        sqlPar = sqlCmd.Parameters.Add("@ItemType", Trim(.Rows(RowIndex).Item("ItemType")))
                        sqlPar = sqlCmd.Parameters.Add("@ItemDesc", Trim(.Rows(RowIndex).Item("ItemDesc")))
                        sqlPar = sqlCmd.Parameters.Add("@nQty", Val(.Rows(RowIndex).Item("nQty")))
                        sqlPar = sqlCmd.Parameters.Add("@Unit", Trim(.Rows(RowIndex).Item("Unit")))
                        sqlCmd.ExecuteNonQuery()
                        ' One command object serves every detail row. Clearing its parameters
                        ' stops the next row from adding a second set with the same names.
                        sqlCmd.Parameters.Clear()
                    Next RowIndex
                End With
            End If
            sqlTran.Commit()
        Catch ex As SqlException
            sqlTran.Rollback()
            GeneralDcEntrySave = ex.Message()
        Finally
            DisposeConnect()
            sqlCmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Calls the GenDcdrRet procedure with one entry number and the caller's condition string, both
    ''' passed as parameters. It fills a DataSet named Details and returns it converted by
    ''' GetXMLDoc. On a SqlException the message only goes to Debug output, and the result is
    ''' whatever was assigned so far: Nothing if the failure happened before the conversion.
    ''' </summary>
    <WebMethod(Description:="General Dc Entry")> _
    Public Function GenDcdrRet(ByVal DcOutNo As Long, ByVal cond As String) As XmlDocument
        Dim dsDetails As New DataSet("Details")
        Dim SqlDa As SqlDataAdapter = New SqlDataAdapter
        Dim SqlCmd As New SqlCommand
        Dim SqlPar As New SqlParameter
        Try
            MakeConnect()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "GenDcdrRet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPar = SqlCmd.Parameters.Add("@DcOutNo", Val(DcOutNo))
            SqlPar = SqlCmd.Parameters.Add("@Cond", cond)
            SqlDa.SelectCommand = SqlCmd
            SqlDa.Fill(dsDetails)
            GenDcdrRet = New XmlDocument
            GenDcdrRet = GetXMLDoc(dsDetails)
        Catch SqlEx As SqlException
            Debug.Write(SqlEx.Message)
        Finally
            DisposeConnect()
        End Try
        Return GenDcdrRet

    End Function

    ''' <summary>
    ''' Recomputes trim quantities for one work order inside a single transaction opened here.
    ''' Fabric regeneration runs first; then each row from rBOMRegenTrim gets its piece count and
    ''' totals rewritten through bBomTrimUpd. If CheckData reports no trim data, only the fabric
    ''' work is committed. Any exception rolls everything back and returns its message; success
    ''' returns Nothing.
    ''' </summary>
    Public Function RegenerateWOBOM(ByVal lngWoNo As Long, ByVal lngOrderId As Long, ByVal lngUnitId As Long) As String

        Dim sqlCmd As SqlCommand
        Dim sqlPar As SqlParameter = New SqlParameter
        Dim DsTrim As DataSet
        Dim DsQty As DataSet
        Dim StrSql As String
        Dim strColor As String
        Dim strSize As String
        Dim lngRowindex As Long
        Dim sngQty As Double
        Dim sngTrimQty As Double
        Dim dblQty As Double
        Dim dblConsQty As Double
        DsTrim = New DataSet

        sqlCmd = New SqlCommand
        Try
            sqlPar = New SqlParameter

            '//To start Transaction.
            MakeConnect()
            ' sqlTran must be set before RegenFabricBOM runs, because that helper attaches its
            ' command to this same transaction.
            sqlTran = SqlCon.BeginTransaction

            '//to regen Order Fabric.                
            RegenFabricBOM(lngWoNo)

            '//to get Accessories Details of the order.
            sqlCmd = New SqlCommand
            sqlPar = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "rBOMRegenTrim"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            SqlPar = sqlCmd.Parameters.Add("@OrderId", Val(lngOrderId))
            SqlPar = sqlCmd.Parameters.Add("@WoNo", Val(lngWoNo))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DsTrim)

            If CheckData(DsTrim) = False Then
                sqlTran.Commit()
            Else
                '//Assign the total assorted qty into Qty Pcs and to calculate Total.
                DsQty = New DataSet
                For lngRowindex = 0 To DsTrim.Tables(0).Rows.Count - 1
                    With DsTrim.Tables(0).Rows(lngRowindex)
                        strColor = Nothing
                        strSize = Nothing
                        ' Sums the work order's piece quantities, and IsNull turns a sum with no
                        ' matching rows into 0. The work order number goes into the text as a
                        ' number. Colour and size are added as parameters, and only when the trim
                        ' row has them, so a trim with neither sums the whole work order.
                        StrSql = "Select IsNull( Sum(WOQty), 0) as TotQty from tblwodtl where Wono=" & Val(lngWoNo)
                        If Len(.Item("Color")) <> 0 And Len(.Item("ASize")) <> 0 Then
                            StrSql = StrSql & " and Color=@Color and ASize=@ASize"
                            strColor = Trim(.Item("Color"))
                            strSize = Trim(.Item("Asize"))
                        ElseIf Len(.Item("Color")) <> 0 Then
                            StrSql = StrSql & " and Color=@Color"
                            strColor = Trim(.Item("Color"))
                        ElseIf Len(.Item("Asize")) <> 0 Then
                            StrSql = StrSql & " and ASize=@ASize"
                            strSize = Trim(.Item("Asize"))
                        End If
                        DsQty = New DataSet
                        DsQty.Clear()
                        sqlCmd = New SqlCommand
                        sqlPar = New SqlParameter
                        With sqlCmd
                            .Connection = SqlCon
                            .CommandText = StrSql
                            .CommandType = CommandType.Text
                            .Transaction = sqlTran
                        End With
                        ' Parameters are added only for the placeholders present in the query
                        ' text. That is why strColor and strSize are reset to Nothing at the start
                        ' of each row.
                        If strColor IsNot Nothing Then sqlPar = sqlCmd.Parameters.Add("@Color", strColor)
                        If strSize IsNot Nothing Then sqlPar = sqlCmd.Parameters.Add("@ASize", strSize)
                        SqlDataAdap = New SqlDataAdapter(sqlCmd)
                        SqlDataAdap.Fill(DsQty)
                        If DsQty.Tables.Count <> 0 Then
                            If DsQty.Tables(0).Rows.Count <> 0 Then
                                sngQty = Val(DsQty.Tables(0).Rows(0).Item("TotQty"))
                            Else
                                sngQty = 0
                            End If
                        Else
                            sngQty = 0
                        End If
                        ' A trim row whose summed quantity is zero is not updated at all.
                        If Val(sngQty) <> 0 Then
                            ' Consumption is cut to three decimals before multiplying. For
                            ' example, 250 pieces at Cons 0.12 gives 30, and a Divide of 12 turns
                            ' that into 2.5.
                            sngTrimQty = Val(sngQty) * CDbl(Format(Val(.Item("Cons")), "#0.000"))
                            If Val(.Item("Divide")) > 0 Then
                                sngTrimQty = sngTrimQty / Val(.Item("Divide"))
                            End If
                            '//to check the total qty.
                            If Round(sngTrimQty, 0) < Val(sngTrimQty) Then
                                sngTrimQty = Round(sngTrimQty, 0) + 1
                            Else
                                sngTrimQty = Round(sngTrimQty, 0)
                            End If

                            '//to update Actual Cons & Actual Total in case of Rgenerate
                            '//post the calculated value.                             
                            sqlCmd = New SqlCommand
                            sqlPar = New SqlParameter
                            With sqlCmd
                                .Connection = SqlCon
                                .CommandText = "bBomTrimUpd"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            ' Cons and ActCons receive the consumption as read, not cut to three
                            ' decimals. TotalQty and ActTotalQty both receive the rounded-up
                            ' total, which was computed from the three-decimal value.
                            sqlPar = sqlCmd.Parameters.Add("@WoNo", Val(lngWoNo))
                            sqlPar = sqlCmd.Parameters.Add("@TrimId", Val(.Item("TrimId")))
                            sqlPar = sqlCmd.Parameters.Add("@Cons", Val(.Item("Cons")))
                            sqlPar = sqlCmd.Parameters.Add("@QtyPcs", Val(sngQty))
                            sqlPar = sqlCmd.Parameters.Add("@TotalQty", Val(sngTrimQty))
                            sqlPar = sqlCmd.Parameters.Add("@ActCons", Val(.Item("Cons")))
                            sqlPar = sqlCmd.Parameters.Add("@ActTotalQty", Val(sngTrimQty))
                            sqlPar = sqlCmd.Parameters.Add("@Spno", Val(.Item("Spno")))
                            sqlPar = sqlCmd.Parameters.Add("@GrColor", Trim(.Item("Color")))
                            sqlPar = sqlCmd.Parameters.Add("@GrSize", Trim(.Item("ASize")))
                            sqlPar = sqlCmd.Parameters.Add("@Unit", Trim(.Item("Unit")))
                            sqlPar = sqlCmd.Parameters.Add("@Divide", Val(.Item("Divide")))
                            sqlPar = sqlCmd.Parameters.Add("@InsertId", Val(.Item("InsertId")))
                            sqlCmd.ExecuteNonQuery()
                        End If
                    End With
                Next lngRowindex
                sqlTran.Commit()
            End If

        Catch ex As SqlException
            '//To rollback the Transaction.
            sqlTran.Rollback()
            RegenerateWOBOM = ex.Message
        Catch ex As Exception
            sqlTran.Rollback()
            RegenerateWOBOM = ex.Message
        Finally
            '//To Close the Connection.
            DisposeConnect()
            sqlCmd = Nothing
            ' Clearing sqlTran after disposal leaves no finished transaction in the shared field
            ' for the next call to pick up.
            sqlTran = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Relies on the connection and transaction already opened by RegenerateWOBOM. A SqlException
    ''' is rethrown so the caller's handler rolls back; the message assigned to the return value
    ''' just before the rethrow never reaches the caller.
    ''' </summary>
    Private Function RegenFabricBOM(ByVal lngWoNo As Long) As Object
        Dim sqlCmd As SqlCommand
        Dim sqlPar As SqlParameter
        Try
            sqlCmd = New SqlCommand
            sqlPar = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "rRegenFabricBOM"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            sqlPar = sqlCmd.Parameters.Add("@WoNo", Val(lngWoNo))
            sqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            RegenFabricBOM = ex.Message
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Order-level version of RegenerateWOBOM. After fabric regeneration, each trim spec row from
    ''' rTrimSpecDet gets QtyPcs and Estimate recomputed and written to tblTrimSpec, all in one
    ''' transaction. Unlike the work-order version, it adds the Allow percentage and writes a row
    ''' even when its piece count is zero.
    ''' </summary>
    Public Function RegenerateOrderWise(ByVal lngOrderId As Long) As String
        Dim sqlCmd As SqlCommand
        Dim sqlPar As SqlParameter = New SqlParameter
        Dim DsTrim As DataSet
        Dim DsQty As DataSet
        Dim StrVal As String
        Dim lngRowindex As Long
        Dim sngQty As Double
        Dim sngTrimQty As Double
        Dim dblQty As Double
        Dim dblConsQty As Double
        DsTrim = New DataSet

        sqlCmd = New SqlCommand
        Try
            sqlPar = New SqlParameter

            '//To start Transaction.
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            '//to regen Order Fabric.                
            RegenerateFabric(lngOrderId)

            '//to get Accessories Details of the order.
            sqlCmd = New SqlCommand
            sqlPar = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "rTrimSpecDet"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            SqlPar = sqlCmd.Parameters.Add("@OrderId", Val(lngOrderId))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DsTrim)

            ' When there is no trim data, the fabric regeneration is committed and the method
            ' leaves early, returning Nothing.
            If CheckData(DsTrim) = False Then
                sqlTran.Commit()
                DisposeConnect()
                sqlCmd = Nothing
                sqlTran = Nothing
                Exit Function
            End If

            '//Assign the total assorted qty into Qty Pcs and to calculate Total.
            With DsTrim.Tables(0)
                For lngRowindex = 0 To .Rows.Count - 1
                    ' GetAssQty reads the piece count for this row's colour and size combination
                    ' through the same connection and transaction.
                    sngQty = Val(GetAssQty(lngOrderId, Trim(.Rows(lngRowindex).Item("Color")), Trim(.Rows(lngRowindex).Item("ASize"))))
                    sngTrimQty = Val(sngQty) * CDbl(Format(Val(.Rows(lngRowindex).Item("Cons")), "#0.000"))
                    ' Allow is a percentage added on top. For example, 200 pieces at Cons 0.5
                    ' gives 100, and an Allow of 5 raises it to 105.
                    sngTrimQty = Val(sngTrimQty) + sngTrimQty * Val(.Rows(lngRowindex).Item("Allow") / 100)
                    If Val(.Rows(lngRowindex).Item("Divide")) > 0 Then
                        ' With a divisor, the estimate is the quotient rounded up, but the
                        ' round-up test compares against the quotient rounded to two decimals. So
                        ' 105/12 = 8.75 gives 9, and 100/12 = 8.33 gives 8, then 9. But 96.03/12 =
                        ' 8.0025 rounds to 8.00 and stays 8.
                        dblConsQty = Round(sngTrimQty / Val(.Rows(lngRowindex).Item("Divide")), 0)
                        If dblConsQty < Round(sngTrimQty / Val(.Rows(lngRowindex).Item("Divide")), 2) Then
                            dblConsQty = dblConsQty + 1
                        End If
                    Else
                        ' Without a divisor, the total itself is rounded up to a whole number and
                        ' used as the estimate.
                        If Round(sngTrimQty, 0) < Val(sngTrimQty) Then
                            sngTrimQty = Round(sngTrimQty, 0) + 1
                        Else
                            sngTrimQty = Round(sngTrimQty)
                        End If
                        dblConsQty = Val(sngTrimQty)
                    End If
                    '//To Update Trim Specification.
                    StrVal = " Update tblTrimSpec Set " & _
                            "  QtyPcs   = " & Val(sngQty) & "," & _
                            " Estimate  = " & Val(dblConsQty) & _
                            " Where OrderId = " & Val(lngOrderId) & _
                            " And SpNo   = " & Val(.Rows(lngRowindex).Item("SpNo"))
                    ' The update text embeds the numbers directly. QtyPcs stores the raw piece
                    ' count and Estimate the rounded result, for rows matched by OrderId and SpNo.
                    sqlCmd = New SqlCommand
                    sqlPar = New SqlParameter
                    With sqlCmd
                        .Connection = SqlCon
                        .CommandText = StrVal
                        .CommandType = CommandType.Text
                        .Transaction = sqlTran
                    End With
                    sqlCmd.ExecuteNonQuery()
                Next lngRowindex
            End With

            sqlTran.Commit()
        Catch ex As SqlException
            '//To rollback the Transaction.
            sqlTran.Rollback()
            RegenerateOrderWise = ex.Message
        Catch ex As Exception
            sqlTran.Rollback()
            RegenerateOrderWise = ex.Message
        Finally
            '//To Close the Connection.
            DisposeConnect()
            sqlCmd = Nothing
            sqlTran = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Has no handler of its own, so any failure propagates to RegenerateOrderWise, whose catch
    ''' rolls back the shared transaction.
    ''' </summary>
    Private Function RegenerateFabric(ByVal lngOrderId As Long) As Object
        Dim sqlCmd As SqlCommand
        Dim sqlPar As New SqlParameter
        sqlCmd = New SqlCommand
        sqlPar = New SqlParameter
        With sqlCmd
            .Connection = SqlCon
            .CommandText = "rRegenOrderFabric"
            .CommandType = CommandType.StoredProcedure
            .Transaction = sqlTran
        End With
        sqlPar = sqlCmd.Parameters.Add("@OrderId", Val(lngOrderId))
        sqlCmd.ExecuteNonQuery()
    End Function

    Private Function GetAssQty(ByVal lngOrderId As Long, ByVal StrGrColor As String, _
                               ByVal strGrSize As String) As Double
        Dim DsAss As DataSet = New DataSet
        Dim StrSql As String
        Dim SqlCmd As SqlCommand
        Dim SqlPar As SqlParameter = New SqlParameter
        Dim iType As Int16
        Dim dblQty As Double

        If Trim(StrGrColor) <> "" And Trim(strGrSize) <> "" Then
            iType = 4
        ElseIf Trim(StrGrColor) = "" And Trim(strGrSize) <> "" Then
            iType = 3
        ElseIf Trim(StrGrColor) <> "" And Trim(strGrSize) = "" Then
            iType = 2
        Else
            iType = 1
        End If

        DS = New DataSet
        Try
            SqlCmd = New SqlCommand
            SqlPar = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rGetTrimOptionWise"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            SqlPar = SqlCmd.Parameters.Add("@OrderId", Val(lngOrderId))
            SqlPar = SqlCmd.Parameters.Add("@Color", Trim(StrGrColor))
            SqlPar = SqlCmd.Parameters.Add("@ASize", Trim(strGrSize))
            SqlPar = SqlCmd.Parameters.Add("@Type", Val(iType))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DsAss)
            ' Any error flag or empty result leaves dblQty at its default of 0, so missing data
            ' yields zero pieces rather than an exception. Only the first row's ExactQty is used.
            If DsAss.HasErrors Then Exit Try
            If DsAss.Tables.Count = 0 Then Exit Try
            If DsAss.Tables(0).HasErrors Then Exit Try
            If DsAss.Tables(0).Rows.Count = 0 Then Exit Try
            dblQty = Val(DsAss.Tables(0).Rows(0).Item("ExactQty"))
        Catch e As Exception
            Throw
        End Try

        GetAssQty = dblQty
    End Function

#End Region

End Class
