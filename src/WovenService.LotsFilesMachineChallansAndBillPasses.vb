Imports System.Xml
Imports System.IO
Imports System.Web.Services
Imports System.Data.SqlClient

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "MACHINE MODULE"
    ''' <summary>
    ''' Reads post-cost rows for one order as XML. With no Finally block here, DisposeConnect is
    ''' called as soon as DS is filled, before the XML conversion, and once more in the Catch block.
    ''' </summary>
    <WebMethod(Description:="Get PostCost")> _
    Public Function GetPostCost(ByVal lngOrderID As Integer) As XmlDocument

        Dim SqlCommand As SqlCommand
        Dim SqlParam As SqlParameter = New SqlParameter
        Dim XmlDocGetPC As XmlDocument
        DS = New DataSet
        Call MakeConnect() 'make connnection
        Try
            SqlCommand = New SqlClient.SqlCommand
            SqlParam = New SqlClient.SqlParameter
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "KProdPostCost"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCommand.Parameters.Add("@OrderID", Val(lngOrderID))

            SqlDataAdap = New SqlDataAdapter(SqlCommand)
            SqlDataAdap.Fill(DS)
            ' The rows are already held in DS, so the connection can be released before GetXMLDoc
            ' builds the document.
            Call DisposeConnect()
            XmlDocGetPC = New XmlDocument
            XmlDocGetPC = GetXMLDoc(DS)
            Return XmlDocGetPC
        Catch ex As Exception
            ' This is the only release on the error path; Throw then passes the original exception
            ' to the caller unchanged.
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves one lot-closing row from the XML inside a single transaction. The result is Nothing
    ''' when the save succeeds and the SQL error text when the procedure fails. Other exception
    ''' types are not caught, so they reach the caller after Finally has disposed the connection.
    ''' </summary>
    <WebMethod(Description:="Lot Closing Save")> _
    Public Function LOTSave(ByVal xmlDoc As XmlDocument) As String

        Dim dsLot As New DataSet("tblLOT")
        Dim SqlCommand As SqlCommand
        Dim SqlParam As SqlParameter = New SqlParameter

        ' The data set from RetDataSet replaces the one created above, so the table must arrive
        ' under the name tblLOT from the XML itself.
        dsLot = RetDataSet(xmlDoc)
        Call MakeConnect() 'make connnection
        ' BeginTransaction needs an open connection, so MakeConnect must run first. The
        ' transaction lives in the shared sqlTran field, which Finally resets to Nothing.
        sqlTran = SqlCon.BeginTransaction
        Try
            ' An XML with no tables skips the save but still commits the empty transaction and
            ' returns Nothing, which the caller cannot tell apart from a successful save.
            If dsLot.Tables.Count <> 0 Then
                SqlCommand = New SqlClient.SqlCommand
                SqlParam = New SqlClient.SqlParameter
                With SqlCommand
                    .Connection = SqlCon
                    .CommandText = "kLOTSAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' Only the first row of tblLOT is read and any further rows are ignored. Each
                ' numeric column passes through Val, which yields a Double, so a blank or
                ' non-numeric cell becomes 0.
                With dsLot.Tables("tblLOT").Rows(0)
                    SqlParam = SqlCommand.Parameters.Add("@WONO", Val(.Item("WONO")))
                    SqlParam = SqlCommand.Parameters.Add("@GarCons", Val(.Item("GarCons")))
                    SqlParam = SqlCommand.Parameters.Add("@BOMREC", Val(.Item("BOMREC")))
                    SqlParam = SqlCommand.Parameters.Add("@BOMISS", Val(.Item("BOMISS")))
                    SqlParam = SqlCommand.Parameters.Add("@BOMBAL", Val(.Item("BOMBAL")))

                    SqlParam = SqlCommand.Parameters.Add("@ISSCUT", Val(.Item("ISSCUT")))
                    SqlParam = SqlCommand.Parameters.Add("@ISSQTY", Val(.Item("ISSQTY")))
                    SqlParam = SqlCommand.Parameters.Add("@ISSBAL", Val(.Item("ISSBAL")))

                    SqlParam = SqlCommand.Parameters.Add("@SEWQTY", Val(.Item("SEWQTY")))
                    SqlParam = SqlCommand.Parameters.Add("@SEWBAL", Val(.Item("SEWBAL")))

                    SqlParam = SqlCommand.Parameters.Add("@CHECKQTY", Val(.Item("CHECKQTY")))
                    SqlParam = SqlCommand.Parameters.Add("@CHECKBAL", Val(.Item("CHECKBAL")))

                    SqlParam = SqlCommand.Parameters.Add("@FINQTY", Val(.Item("FINQTY")))
                    SqlParam = SqlCommand.Parameters.Add("@FINBAL", Val(.Item("FINBAL")))

                    SqlParam = SqlCommand.Parameters.Add("@SHIPQTY", Val(.Item("SHIPQTY")))
                    SqlParam = SqlCommand.Parameters.Add("@SHIPBAL", Val(.Item("SHIPBAL")))

                    SqlParam = SqlCommand.Parameters.Add("@Sampqty", Val(.Item("SampQty")))
                    SqlParam = SqlCommand.Parameters.Add("@LineReject", Val(.Item("LineReject")))
                    SqlParam = SqlCommand.Parameters.Add("@TotshipQty", Val(.Item("TotShipQty")))
                    SqlParam = SqlCommand.Parameters.Add("@BalQTy", Val(.Item("BalQty")))
                    SqlParam = SqlCommand.Parameters.Add("@Fresh", Val(.Item("Fresh")))
                    SqlParam = SqlCommand.Parameters.Add("@Defect", Val(.Item("Defect")))
                    SqlParam = SqlCommand.Parameters.Add("@WashReject", Val(.Item("WashReject")))
                    SqlParam = SqlCommand.Parameters.Add("@FinReject", Val(.Item("FinReject")))
                    SqlParam = SqlCommand.Parameters.Add("@InComplete", Val(.Item("Incomplete")))
                    SqlParam = SqlCommand.Parameters.Add("@QSAmpPcs", Val(.Item("QSampPcs")))
                    SqlParam = SqlCommand.Parameters.Add("@FinGoodPcs", Val(.Item("FinGoodPcs")))
                    SqlParam = SqlCommand.Parameters.Add("@OTotQty", Val(.Item("OTotQty")))

                    ' OpType is the only text value; it is trimmed so that surrounding spaces from
                    ' the XML do not reach the procedure.
                    SqlParam = SqlCommand.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    SqlCommand.ExecuteNonQuery()

                End With

            End If
            sqlTran.Commit()
        Catch ex As SqlException
            ' Rolling back before returning keeps a failed procedure call from leaving part of its
            ' writes behind, and the server's message becomes the method's result.
            sqlTran.Rollback()
            Return ex.Message

        Finally
            ' sqlTran is a shared field that ProcBillPassNew and GarmentBillPassNew also attach to
            ' their commands, so it is set back to Nothing once this transaction is finished.
            SqlCommand = Nothing
            sqlTran = Nothing
            SqlParam = Nothing
            Call DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Reads the saved lot data for one work order number, with the same release-then-convert order
    ''' and rethrow on error as GetPostCost.
    ''' </summary>
    <WebMethod(Description:="RET LOT")> _
  Public Function RETLOT(ByVal lngWONO As Integer) As XmlDocument

        Dim SqlCommand As SqlCommand
        Dim SqlParam As SqlParameter = New SqlParameter
        Dim XmlDocGetPC As XmlDocument
        DS = New DataSet
        Call MakeConnect() 'make connnection
        Try
            SqlCommand = New SqlClient.SqlCommand
            SqlParam = New SqlClient.SqlParameter
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "KLOTRET"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCommand.Parameters.Add("@WONO", Val(lngWONO))

            SqlDataAdap = New SqlDataAdapter(SqlCommand)
            SqlDataAdap.Fill(DS)
            Call DisposeConnect()
            XmlDocGetPC = New XmlDocument
            XmlDocGetPC = GetXMLDoc(DS)
            Return XmlDocGetPC
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes LineBytes as text to the file named by joining Foldername and FileName, creating the
    ''' file or overwriting it. It returns a fixed success message, or the exception message if
    ''' anything fails, and never lets an exception escape.
    ''' </summary>
    <WebMethod(Description:="FileWrite")> _
  Public Function FileWrite(ByVal LineBytes As String, ByVal Foldername As String, ByVal FileName As String) As String

        Try
            ' The two parts are joined with a single backslash, so Foldername "C:\data" with
            ' FileName "a.txt" gives "C:\data\a.txt", and a Foldername that already ends in a
            ' backslash gives a doubled separator.
            Dim FullFileName As String = Foldername & "\" & FileName
            Dim SW As StreamWriter = New StreamWriter(FullFileName)
            SW.Write(LineBytes)
            ' Close flushes the buffered text and releases the file handle.
            SW.Close()
            Return "Record Written Successfully"
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Returns the lines of the file as a string array, one element per line. On an error, element
    ''' 0 is overwritten with the exception message and that array is returned.
    ''' </summary>
    <WebMethod(Description:="Read File")> _
  Public Function FileRead(ByVal Foldername As String, ByVal FileName As String) As String()

        Dim FullFileName As String = Foldername & "\" & FileName
        Dim fileRecord As String
        Dim count As Integer
        Dim SR As StreamReader
        Dim FileContents(0) As String
        count = 0

        Try
            SR = New StreamReader(FullFileName)
            Do
                ReDim Preserve FileContents(count)
                fileRecord = SR.ReadLine()
                FileContents(count) = fileRecord
                count += 1
            Loop Until fileRecord Is Nothing
            SR.Close()
            Return FileContents
        Catch ex As Exception
            FileContents(0) = ex.Message
            Return FileContents
        End Try

    End Function

#End Region
    <WebMethod(Description:="Machine DCOUT Save")> _
Public Function MachDCOutSave(ByVal xmldoc As XmlDocument, ByVal strType As String) As String

        ' This local DS shadows the shared DS field, so the save leaves the data set used by the
        ' read methods untouched.
        Dim DS As New DataSet("tblDc")
        Dim SqlCommand As SqlCommand
        Dim SqlParam As SqlParameter = New SqlParameter
        Dim SqlParamOut As SqlParameter
        Dim lngDcoutNo As Integer
        Dim i As Integer

        DS = RetDataSet(xmldoc)
        Call MakeConnect() 'make connnection
        sqlTran = SqlCon.BeginTransaction
        Try
            If DS.Tables.Count <> 0 Then
                SqlCommand = New SqlClient.SqlCommand
                SqlParam = New SqlClient.SqlParameter
                With SqlCommand
                    .Connection = SqlCon
                    .CommandText = "kMDCOuthdrsave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With DS.Tables("tblDcHdr").Rows(0)
                    ' InputOutput lets the procedure send a number back through @DcoutNo. Setting
                    ' SqlDbType to Int after Add replaces the float type inferred from Val's
                    ' Double.
                    SqlParamOut = SqlCommand.Parameters.Add("@DcoutNo", Val(.Item("DcOutNo")))
                    SqlParamOut.Direction = ParameterDirection.InputOutput
                    SqlParamOut.SqlDbType = SqlDbType.Int
                    SqlParam = SqlCommand.Parameters.Add("@DcOutDt", Trim(.Item("DcOutDt")))
                    SqlParam = SqlCommand.Parameters.Add("@FromUnit", Val(.Item("FromUnit")))
                    SqlParam = SqlCommand.Parameters.Add("@ToUnit", Val(.Item("ToUnit")))
                    SqlParam = SqlCommand.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    SqlParam = SqlCommand.Parameters.Add("@UserID", Val(.Item("UserID")))
                    SqlParam = SqlCommand.Parameters.Add("@CarriedBy", Trim(.Item("CarriedBy")))
                    SqlParam = SqlCommand.Parameters.Add("@Transport", Trim(.Item("Transport")))
                    SqlParam = SqlCommand.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    ' For an existing challan, the number is known before the call. For OpType New
                    ' it is known only after ExecuteNonQuery, which is why the two checks sit on
                    ' either side of the call. For example, New with DcOutNo 0 and a procedure
                    ' that writes 57 into @DcoutNo means 57 is used for every detail row.
                    If Trim(.Item("OpType")) <> "New" Then
                        lngDcoutNo = Val(.Item("DcOutNo"))
                    End If
                    SqlCommand.ExecuteNonQuery()
                    If Trim(.Item("OpType")) = "New" Then
                        lngDcoutNo = SqlParamOut.Value
                    End If

                End With
                ' If the XML has no tblDcDtl table, DS.Tables("tblDcDtl") returns Nothing. The
                ' NullReferenceException from .Rows is absorbed here, so a challan with only a
                ' header still commits.
                Try
                    If DS.Tables("tblDcDtl").Rows.Count <> 0 Then
                        With DS.Tables("tblDcDtl")
                            For i = 0 To (.Rows.Count - 1)
                                ' A fresh command for each detail row starts with an empty
                                ' parameter collection. Each row carries the challan number from
                                ' the header step together with its own machine columns.
                                SqlCommand = New SqlClient.SqlCommand
                                SqlParam = New SqlClient.SqlParameter
                                SqlCommand.Connection = SqlCon
                                SqlCommand.CommandText = "kMDCOutDtlSave"
                                SqlCommand.CommandType = CommandType.StoredProcedure
                                SqlCommand.Transaction = sqlTran
                                SqlParam = SqlCommand.Parameters.Add("@DcOutNo", Val(lngDcoutNo))
                                SqlParam = SqlCommand.Parameters.Add("@FromUnit", Val(.Rows(i)("FromUnit")))
                                SqlParam = SqlCommand.Parameters.Add("@toUnit", Val(.Rows(i)("toUnit")))
                                SqlParam = SqlCommand.Parameters.Add("@SLNO", Trim(.Rows(i)("SLNO")))
                                SqlParam = SqlCommand.Parameters.Add("@SrNo", Trim(.Rows(i)("SrNo")))
                                SqlParam = SqlCommand.Parameters.Add("@MachineID", Trim(.Rows(i)("MachineID")))
                                SqlParam = SqlCommand.Parameters.Add("@Remarks", Trim(.Rows(i)("Remarks")))
                                SqlParam = SqlCommand.Parameters.Add("@OpType", Trim(.Rows(i)("OpType")))
                                SqlParam = SqlCommand.Parameters.Add("@RowType", Trim(.Rows(i)("RowType")))
                                SqlCommand.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As NullReferenceException
                End Try
            End If

            sqlTran.Commit()
            ' The Integer is converted to text on return, so challan 57 comes back as "57". An XML
            ' with no tables commits nothing and returns "0".
            Return lngDcoutNo
        Catch ex As SqlException
            ' Only an SqlException triggers the rollback and the message. Rollback undoes the
            ' header and any detail rows already written.
            sqlTran.Rollback()
            Return ex.Message

        Finally
            SqlCommand = Nothing
            sqlTran = Nothing
            SqlParam = Nothing
            Call DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Saves a machine challan in against its challan out, in the same header-then-detail order as
    ''' MachDCOutSave. The result is the challan-in number as text, or the SQL error message.
    ''' </summary>
    <WebMethod(Description:="Machine DCIN Save")> _
Public Function MachDCINSave(ByVal xmldoc As XmlDocument) As String

        Dim DS As New DataSet("tblDc")
        Dim SqlCommand As SqlCommand
        Dim SqlParam As SqlParameter = New SqlParameter
        Dim SqlParamOut As SqlParameter
        Dim lngDcINNo As Integer
        Dim i As Integer

        DS = RetDataSet(xmldoc)
        Call MakeConnect() 'make connnection
        sqlTran = SqlCon.BeginTransaction
        Try
            If DS.Tables.Count <> 0 Then
                SqlCommand = New SqlClient.SqlCommand
                SqlParam = New SqlClient.SqlParameter
                With SqlCommand
                    .Connection = SqlCon
                    .CommandText = "kMDCInhdrsave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With DS.Tables("tblDcHdr").Rows(0)
                    ' This follows the same InputOutput pattern as the challan out: for OpType New
                    ' the number is read back from @DcInNo after the call, and otherwise the
                    ' DcInNo from the XML is kept.
                    SqlParamOut = SqlCommand.Parameters.Add("@DcInNo", Val(.Item("DcInNo")))
                    SqlParamOut.Direction = ParameterDirection.InputOutput
                    SqlParamOut.SqlDbType = SqlDbType.Int
                    SqlParam = SqlCommand.Parameters.Add("@DcOutNo", Val(.Item("DcOutNo")))
                    SqlParam = SqlCommand.Parameters.Add("@DcInDt", Trim(.Item("DcInDt")))
                    SqlParam = SqlCommand.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    SqlParam = SqlCommand.Parameters.Add("@UserID", Val(.Item("UserID")))
                    SqlParam = SqlCommand.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    If Trim(.Item("OpType")) <> "New" Then
                        lngDcINNo = Val(.Item("DcInNo"))
                    End If
                    SqlCommand.ExecuteNonQuery()
                    If Trim(.Item("OpType")) = "New" Then
                        lngDcINNo = SqlParamOut.Value
                    End If

                End With
                Try
                    ' As in MachDCOutSave, a missing tblDcDtl is tolerated through the
                    ' NullReferenceException catch. Detail rows here carry only the challan-in
                    ' number and the machine fields, with no unit columns.
                    If DS.Tables("tblDcDtl").Rows.Count <> 0 Then
                        With DS.Tables("tblDcDtl")
                            For i = 0 To (.Rows.Count - 1)
                                SqlCommand = New SqlClient.SqlCommand
                                SqlParam = New SqlClient.SqlParameter
                                SqlCommand.Connection = SqlCon
                                SqlCommand.CommandText = "kMDCInDtlSave"
                                SqlCommand.CommandType = CommandType.StoredProcedure
                                SqlCommand.Transaction = sqlTran
                                SqlParam = SqlCommand.Parameters.Add("@DcInNo", Val(lngDcINNo))
                                SqlParam = SqlCommand.Parameters.Add("@SLNO", Trim(.Rows(i)("SLNO")))
                                SqlParam = SqlCommand.Parameters.Add("@SrNo", Trim(.Rows(i)("SrNo")))
                                SqlParam = SqlCommand.Parameters.Add("@MachineID", Trim(.Rows(i)("MachineID")))
                                SqlParam = SqlCommand.Parameters.Add("@Remarks", Trim(.Rows(i)("Remarks")))
                                SqlParam = SqlCommand.Parameters.Add("@OpType", Trim(.Rows(i)("OpType")))
                                SqlCommand.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As NullReferenceException
                End Try
            End If

            sqlTran.Commit()
            Return lngDcINNo
        Catch ex As SqlException
            sqlTran.Rollback()
            Return ex.Message

        Finally
            SqlCommand = Nothing
            sqlTran = Nothing
            SqlParam = Nothing
            Call DisposeConnect()
        End Try
    End Function

#Region "Bill Pass"
    ''' <summary>
    ''' Reads bill-pass data for one challan-in number and a trimmed type string through
    ''' kProcBillPassNew, releasing the connection before building the XML.
    ''' </summary>
    <WebMethod(Description:="Process Bill Pass  New Retrieve")> _
 Public Function ProcBillPassNew(ByVal lngDcinNo As Long, ByVal strType As String) As XmlDocument

        Dim SqlCommand As SqlCommand
        Dim SqlParam As SqlParameter = New SqlParameter
        Dim XmlDocProcBPN As XmlDocument
        DS = New DataSet
        Call MakeConnect() 'make connnection
        Try
            SqlCommand = New SqlClient.SqlCommand
            SqlParam = New SqlClient.SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "kProcBillPassNew"
                .CommandType = CommandType.StoredProcedure
                ' The command takes whatever the shared sqlTran field holds at the time of the
                ' call; LOTSave and the two challan saves reset that field to Nothing when they
                ' finish.
                .Transaction = sqlTran
            End With
            SqlParam = SqlCommand.Parameters.Add("@dcinNO", Val(lngDcinNo))
            SqlParam = SqlCommand.Parameters.Add("@Type", Trim(strType))

            SqlDataAdap = New SqlDataAdapter(SqlCommand)
            SqlDataAdap.Fill(DS)
            Call DisposeConnect()
            XmlDocProcBPN = New XmlDocument
            XmlDocProcBPN = GetXMLDoc(DS)
            Return XmlDocProcBPN
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
    ''' <summary>
    ''' This is the garment form of ProcBillPassNew: the same flow, but with only the challan-in
    ''' number, sent to VGarmentBillPassNew.
    ''' </summary>
    <WebMethod(Description:="Garment Bill Pass  New Retrieve")> _
Public Function GarmentBillPassNew(ByVal lngDcinNo As Long) As XmlDocument

        Dim SqlCommand As SqlCommand
        Dim SqlParam As SqlParameter = New SqlParameter
        Dim XmlDocProcBPN As XmlDocument
        DS = New DataSet
        Call MakeConnect() 'make connnection
        Try
            SqlCommand = New SqlClient.SqlCommand
            SqlParam = New SqlClient.SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "VGarmentBillPassNew"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            SqlParam = SqlCommand.Parameters.Add("@dcinNO", Val(lngDcinNo))

            SqlDataAdap = New SqlDataAdapter(SqlCommand)
            SqlDataAdap.Fill(DS)
            Call DisposeConnect()
            XmlDocProcBPN = New XmlDocument
            XmlDocProcBPN = GetXMLDoc(DS)
            Return XmlDocProcBPN
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

#End Region


End Class
