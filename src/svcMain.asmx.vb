' Saves fabric and trim receipts that arrive as XML, each inside one SQL transaction on the shared
' SqlCon connection. A save method turns the XML into a DataSet and runs a header stored procedure
' with the first header row. It then runs one detail stored procedure per row of each detail
' table, all bound to the class-level sqlTran. JRecUpdDtl and JTrimRecUpdDtl run an update
' procedure inside that same transaction, before the header save for existing receipts and again
' after the details. A SqlException rolls everything back and its message becomes the return
' value; otherwise the receipt number is returned as text.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Data.SqlClient
Imports System.Xml

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Saves one fabric receipt from tblFabRecHdr plus the optional tblFabRecDtl and tblRecTakaDtl
    ''' tables. Type picks when kJFabRecUpdate runs. With 0, it runs before the header for non-New
    ''' receipts and again after all rows unless OpType is Delete. With 1, it runs once after the
    ''' detail rows, only when detail rows exist and OpType is not Delete.
    ''' </summary>
    <WebMethod(Description:="Sample Save")> _
    Public Function kJFabRecSave(ByVal xmlDoc As XmlDocument, ByVal Type As Integer) As String
        Dim SqlComm As SqlCommand
        Dim SqlPara As New SqlParameter
        Dim dsRec As New DataSet("tblFabERc")
        ' Receipt number used for every detail and takka row; it comes from the XML for edits and
        ' deletes, and from the @RecNo output for New.
        Dim lngGRNO As Integer
        Dim i As Integer
        ' The request is parsed before the connection opens, so a parse failure leaves no
        ' transaction behind.
        dsRec = RetDataSet(xmlDoc)
        MakeConnect()
        ' Every command below, including those in JRecUpdDtl, joins this transaction through the
        ' class-level sqlTran.
        sqlTran = SqlCon.BeginTransaction
        Try
            ' With no tables the method commits an empty transaction and returns Nothing, because
            ' kJFabRecSave is never assigned.
            If dsRec.Tables.Count <> 0 Then
                SqlComm = New SqlCommand
                SqlPara = New SqlParameter
                With SqlComm
                    .Connection = SqlCon
                    .CommandText = "kJFabRecpHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' Only the first header row is read; a missing or empty header table raises an
                ' exception other than SqlException, which skips both Commit and Rollback and
                ' leaves through Finally.
                With dsRec.Tables("tblFabRecHdr").Rows(0)
                    ' Val turns the column into a Double, for example "42" becomes 42.0, so
                    ' numeric parameters added this way are inferred as float.
                    SqlPara = SqlComm.Parameters.Add("@RecSNo", Val(.Item("RecsNo")))
                    SqlPara = SqlComm.Parameters.Add("@Finyear", Val(.Item("Finyear")))
                    Dim sPara As SqlParameter
                    sPara = SqlComm.Parameters.Add("@RecNo", Val(.Item("RecNo")))
                    ' InputOutput lets the header procedure send back the receipt number; setting
                    ' Int overrides the float type the Double from Val would imply.
                    sPara.Direction = ParameterDirection.InputOutput
                    sPara.SqlDbType = SqlDbType.Int
                    SqlPara = SqlComm.Parameters.Add("@PONo", Val(.Item("PONO")))
                    ' Dates go in as the raw column objects, so their parameter type follows the
                    ' column type the DataSet holds.
                    SqlPara = SqlComm.Parameters.Add("@RecDt", (.Item("RecDt")))
                    SqlPara = SqlComm.Parameters.Add("@DcDt", (.Item("DcDt")))
                    SqlPara = SqlComm.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    SqlPara = SqlComm.Parameters.Add("@DcNo", Trim(.Item("DCNO")))
                    SqlPara = SqlComm.Parameters.Add("@Type", Trim(.Item("Type")))
                    SqlPara = SqlComm.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    SqlPara = SqlComm.Parameters.Add("@UnitId", Val(.Item("UnitID")))
                    SqlPara = SqlComm.Parameters.Add("@UnitType", Trim(.Item("UnitType")))
                    ' For edits and deletes the number is known up front, and with Type 0 the
                    ' mode-0 update runs before the header procedure executes.
                    If Trim(.Item("OpType")) <> "New" Then
                        lngGRNO = Val(.Item("RecNo"))
                        If Type = 0 Then
                            JRecUpdDtl(lngGRNO, 0, Val(.Item("PONO")), Type)
                        End If
                    End If
                    SqlComm.ExecuteNonQuery()
                    ' For New receipts the number exists only after ExecuteNonQuery has filled
                    ' @RecNo; assigning the Object converts it to Integer.
                    If Trim(.Item("OpType")) = "New" Then
                        lngGRNO = sPara.Value
                    End If
                End With
                ' Tables("tblFabRecDtl") returns Nothing when the XML lacks that table, and
                ' reading Rows then raises NullReferenceException, which this handler swallows so
                ' the save continues without details.
                Try
                    If dsRec.Tables("tblFabRecDtl").Rows.Count <> 0 Then
                        With dsRec.Tables("tblFabRecDtl")
                            For i = 0 To .Rows.Count - 1
                                ' A fresh command per row keeps the previous row's parameters from
                                ' piling up in one Parameters collection.
                                SqlComm = New SqlCommand
                                SqlPara = New SqlParameter
                                With SqlComm
                                    .Connection = SqlCon
                                    .CommandText = "kFabrecDtlsave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                ' Rows are tied to lngGRNO rather than to any number in the row,
                                ' so New receipts use the number the header procedure returned.
                                SqlPara = SqlComm.Parameters.Add("@RecNo", Val(lngGRNO))
                                SqlPara = SqlComm.Parameters.Add("@PoNo", Val(.Rows(i).Item("PoNo")))
                                SqlPara = SqlComm.Parameters.Add("@POSLNO", Trim(.Rows(i).Item("POSLNO")))
                                SqlPara = SqlComm.Parameters.Add("@FabID", Val(.Rows(i).Item("FabID")))
                                SqlPara = SqlComm.Parameters.Add("@RecSLNO", Val(.Rows(i).Item("RecSLNO")))
                                SqlPara = SqlComm.Parameters.Add("@RecQty", Val(.Rows(i).Item("RecQty")))
                                SqlPara = SqlComm.Parameters.Add("@BalNo", Trim(.Rows(i).Item("BalNo")))
                                SqlPara = SqlComm.Parameters.Add("@Unit", Trim(.Rows(i).Item("Unit")))
                                SqlPara = SqlComm.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                                SqlPara = SqlComm.Parameters.Add("@RowType", Val(.Rows(i).Item("RowType")))
                                SqlComm.ExecuteNonQuery()
                            Next
                            ' With Type 1 the update runs once after all detail rows, in mode 1
                            ' with PONO 0, and is skipped for deletes.
                            If Trim(dsRec.Tables("tblFabRecHdr").Rows(0).Item("OpType")) <> "Delete" Then
                                If Type = 1 Then
                                    JRecUpdDtl(lngGRNO, 1, 0, Type)
                                End If
                            End If
                        End With
                    End If
                Catch p As NullReferenceException
                End Try
                ' Same missing-table handling as the detail step, applied to the takka rows.
                Try
                    If dsRec.Tables("tblRecTakaDtl").Rows.Count <> 0 Then
                        With dsRec.Tables("tblRecTakaDtl")
                            For i = 0 To .Rows.Count - 1
                                SqlComm = New SqlCommand
                                SqlPara = New SqlParameter
                                With SqlComm
                                    .Connection = SqlCon
                                    .CommandText = "kFabrecTakasave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                SqlPara = SqlComm.Parameters.Add("@RecNo", Val(lngGRNO))
                                SqlPara = SqlComm.Parameters.Add("@RecSLNO", Val(.Rows(i).Item("RecSLno")))
                                SqlPara = SqlComm.Parameters.Add("@Shade", Trim(.Rows(i).Item("Shade")))
                                ' TotalTakka and TotalQty are sent as trimmed strings, so SQL
                                ' Server converts them to the procedure's declared types.
                                SqlPara = SqlComm.Parameters.Add("@TotalTakka", Trim(.Rows(i).Item("TotalTakka")))
                                SqlPara = SqlComm.Parameters.Add("@TotalQty", Trim(.Rows(i).Item("TotalQty")))
                                SqlPara = SqlComm.Parameters.Add("@TakkaSNo", Trim(.Rows(i).Item("TakkaSno")))
                                SqlPara = SqlComm.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                                SqlComm.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch q As NullReferenceException
                End Try
                ' With Type 0 the update runs a second time, in mode 1 with the header PONO, after
                ' all detail and takka rows are written.
                If Trim(dsRec.Tables("tblFabRecHdr").Rows(0).Item("OpType")) <> "Delete" Then
                    If Type = 0 Then
                        JRecUpdDtl(lngGRNO, 1, Val(dsRec.Tables("tblFabRecHdr").Rows(0).Item("PONO")), Type)
                    End If
                End If
                ' On success the caller receives the number as text, for example 1057 becomes
                ' "1057".
                kJFabRecSave = CType(lngGRNO, String)
            End If
            sqlTran.Commit()
        Catch sqlex As SqlException
            ' Only a SqlException is rolled back here, and its message is returned in place of the
            ' number.
            sqlTran.Rollback()
            kJFabRecSave = sqlex.Message
        Finally
            ' sqlTran is cleared because it is class-level state read by the next save and by the
            ' update helpers.
            SqlComm = Nothing
            sqlTran = Nothing
            SqlPara = Nothing
            ' Runs after Commit, after Rollback, or as another exception leaves the method.
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Runs kJFabRecUpdate with the receipt number, an IntType mode and a PONO, using the SqlCon
    ''' and sqlTran left by the caller. The save methods therefore call it between BeginTransaction
    ''' and Commit. Returned rows are filled into the class-level DS and handed back as XML through
    ''' GetXMLDoc, a result the save method does not use.
    ''' </summary>
    Public Function JRecUpdDtl(ByVal lngGRNO As Long, ByVal Type As Integer, ByVal lngPONO As Long, ByVal recType As Integer) As XmlDocument
        Dim SqlComm As SqlCommand
        Dim SqlPara As New SqlParameter
        ' DS is class-level, so each call replaces the previous result.
        DS = New DataSet
        Dim XmlDoc As XmlDocument
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "kJFabRecUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            SqlPara = SqlComm.Parameters.Add("@RecNO", Val(lngGRNO))
            SqlPara = SqlComm.Parameters.Add("@IntType", Val(Type))
            SqlPara = SqlComm.Parameters.Add("@PONO", Val(lngPONO))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            XmlDoc = New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            ' Throw without an argument keeps the original stack trace, so the caller's
            ' SqlException handler can still roll back.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves one trim receipt in the same shape as the fabric save, using tblTrimRecHdr and an
    ''' optional tblTrimRecDtl with no takka table. JTrimRecUpdDtl is called whatever Type is. It
    ''' runs in mode 0 before the header for non-New receipts, and in mode 1 with PONO 0 after
    ''' detail rows unless OpType is Delete.
    ''' </summary>
    <WebMethod(Description:="Trim Receipt Save")> _
    Public Function kJTrimRecSave(ByVal xmlDoc As XmlDocument, ByVal Type As Integer) As String
        Dim SqlComm As SqlCommand
        Dim SqlPara As New SqlParameter
        Dim dsRec As New DataSet("tblTrimRec")
        Dim lngGRNO As Integer
        Dim i As Integer
        dsRec = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If dsRec.Tables.Count <> 0 Then
                SqlComm = New SqlCommand
                SqlPara = New SqlParameter
                With SqlComm
                    .Connection = SqlCon
                    .CommandText = "kJTrimRecHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With dsRec.Tables("tblTrimRecHdr").Rows(0)
                    SqlPara = SqlComm.Parameters.Add("@RecSNo", Val(.Item("RecSNo")))
                    SqlPara = SqlComm.Parameters.Add("@finyear", Val(.Item("finyear")))
                    Dim sPara As SqlParameter
                    sPara = SqlComm.Parameters.Add("@RecNo", Val(.Item("RecNo")))
                    sPara.Direction = ParameterDirection.InputOutput
                    sPara.SqlDbType = SqlDbType.Int
                    SqlPara = SqlComm.Parameters.Add("@PONo", Val(.Item("PONO")))
                    SqlPara = SqlComm.Parameters.Add("@RecDt", (.Item("RecDt")))
                    SqlPara = SqlComm.Parameters.Add("@DcDt", (.Item("DcDt")))
                    SqlPara = SqlComm.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    SqlPara = SqlComm.Parameters.Add("@DcNo", Trim(.Item("DCNO")))
                    SqlPara = SqlComm.Parameters.Add("@RecType", Trim(.Item("Rectype")))
                    SqlPara = SqlComm.Parameters.Add("@UnitID", Val(.Item("UnitID")))
                    SqlPara = SqlComm.Parameters.Add("@Unittype", Trim(.Item("UnitType")))
                    SqlPara = SqlComm.Parameters.Add("@OpType", Trim(.Item("OpType")))

                    ' The mode-0 update runs before ExecuteNonQuery, so within the transaction it
                    ' sees the receipt as stored before this header is applied.
                    If Trim(.Item("OpType")) <> "New" Then
                        lngGRNO = Val(.Item("RecNo"))
                        JTrimRecUpdDtl(lngGRNO, 0, Val(.Item("PONO")), Type)
                    End If
                    SqlComm.ExecuteNonQuery()
                    If Trim(.Item("OpType")) = "New" Then
                        lngGRNO = sPara.Value
                    End If
                End With
                ' A missing tblTrimRecDtl is skipped through the NullReferenceException handler,
                ' and then no mode-1 update runs.
                Try
                    If dsRec.Tables("tblTrimRecDtl").Rows.Count <> 0 Then
                        With dsRec.Tables("tblTrimRecDtl")
                            For i = 0 To .Rows.Count - 1
                                SqlComm = New SqlCommand
                                SqlPara = New SqlParameter
                                With SqlComm
                                    .Connection = SqlCon
                                    .CommandText = "kTrimRecDtlsave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                SqlPara = SqlComm.Parameters.Add("@RecNo", Val(lngGRNO))
                                SqlPara = SqlComm.Parameters.Add("@POSLNO", Trim(.Rows(i).Item("POSLNO")))
                                SqlPara = SqlComm.Parameters.Add("@TrimID", Val(.Rows(i).Item("TrimID")))
                                SqlPara = SqlComm.Parameters.Add("@RecSLNO", Val(.Rows(i).Item("RecSLNO")))
                                SqlPara = SqlComm.Parameters.Add("@RecQty", Val(.Rows(i).Item("RecQty")))
                                SqlPara = SqlComm.Parameters.Add("@Unit", Trim(.Rows(i).Item("Unit")))
                                SqlPara = SqlComm.Parameters.Add("@FstUnit", Trim(.Rows(i).Item("FstUnit")))
                                SqlPara = SqlComm.Parameters.Add("@FstConvQty", Val(.Rows(i).Item("FstConvQty")))
                                SqlPara = SqlComm.Parameters.Add("@FstActQty", Val(.Rows(i).Item("FstActQty")))
                                SqlPara = SqlComm.Parameters.Add("@SndUnit", Trim(.Rows(i).Item("SndUnit")))
                                SqlPara = SqlComm.Parameters.Add("@SndConvQty", Val(.Rows(i).Item("SndConvQty")))
                                SqlPara = SqlComm.Parameters.Add("@SndActQty", Val(.Rows(i).Item("SndActQty")))
                                SqlPara = SqlComm.Parameters.Add("@ActQty", Val(.Rows(i).Item("ActQty")))
                                SqlPara = SqlComm.Parameters.Add("@PoNo", Val(.Rows(i).Item("PoNo")))
                                SqlPara = SqlComm.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                                ' RowType is sent trimmed as text here, while the fabric detail
                                ' sends it through Val as a number.
                                SqlPara = SqlComm.Parameters.Add("@RowType", Trim(.Rows(i).Item("RowType")))
                                SqlComm.ExecuteNonQuery()
                            Next
                            If Trim(dsRec.Tables("tblTrimRecHdr").Rows(0).Item("OpType")) <> "Delete" Then
                                JTrimRecUpdDtl(lngGRNO, 1, 0, Type)
                            End If
                        End With
                    End If
                Catch s As NullReferenceException
                End Try
                kJTrimRecSave = CType(lngGRNO, String)
            End If
            sqlTran.Commit()
        Catch sqlex As SqlException
            sqlTran.Rollback()
            kJTrimRecSave = sqlex.Message
        Finally
            SqlComm = Nothing
            sqlTran = Nothing
            SqlPara = Nothing
            DisposeConnect()
        End Try
    End Function
    'JTrimRecUpdateDtl
    Public Function JTrimRecUpdDtl(ByVal lngGRNO As Long, ByVal Type As Integer, ByVal lngPONO As Long, ByVal RecType As Integer) As XmlDocument
        ' Mirrors JRecUpdDtl but calls kJTrimRecUpdate, relying on the caller's open transaction
        ' and rethrowing any failure to kJTrimRecSave's handler.
        Dim SqlComm As SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet
        Dim XmlDoc As XmlDocument
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "kJTrimRecUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            SqlPara = New SqlParameter
            SqlPara = SqlComm.Parameters.Add("@RecNO", Val(lngGRNO))
            SqlPara = SqlComm.Parameters.Add("@IntType", Val(Type))
            SqlPara = SqlComm.Parameters.Add("@PONO", Val(lngPONO))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            XmlDoc = New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns a fixed string, ignores its XML argument and touches no connection or transaction
    ''' state.
    ''' </summary>
    <WebMethod(Description:="Season Save")> _
     Public Function TestMethod(ByVal xmlDoc As Xml.XmlDocument) As String
        Return "sam is a good boy"
    End Function

End Class
