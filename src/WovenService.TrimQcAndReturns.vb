Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Xml.XPath

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region " Web Services "

#Region "Method Of TrimQCPass"
    ''' <summary>
    ''' Saves one QC pass in a single transaction on the shared SqlCon. It writes a header row, then
    ''' every detail row, and runs TrimQcUpdDtl before the writes (flag 0, edits and deletes only)
    ''' and after them (flag 1, unless deleting). Type selects the update procedure inside
    ''' TrimQcUpdDtl: 0 gives kTrimQcUpdate and any other value gives kMultiTrimQcUpdate. The caller
    ''' receives the QC number as a string, the SqlException message after a rollback, or Nothing
    ''' when the dataset has no tables.
    ''' </summary>
    <WebMethod(Description:="Trim QCPASS Save")> _
    Public Function kTrimQcSave(ByVal xmlDoc As XmlDocument, ByVal Type As Integer) As String
        Dim cmd As SqlCommand
        Dim sqlPara As SqlParameter = New SqlParameter
        Dim RowNo, intQcNo, intqcNoReturn As Integer
        Dim lngRecNo As Long
        Dim dsTrimQc As DataSet = New DataSet("tblTrimQc")
        ' The DataSet created on the line above is replaced here by the one RetDataSet builds from
        ' the posted XML. Its tables are then looked up by the names tblTrimQcHdr and
        ' tblTrimQcDtl.
        dsTrimQc = RetDataSet(xmlDoc)
        MakeConnect()
        ' BeginTransaction needs SqlCon open, so MakeConnect must run first. The transaction is
        ' kept in the shared sqlTran field because TrimQcUpdDtl enlists its command through that
        ' field rather than through a parameter.
        sqlTran = SqlCon.BeginTransaction
        Try
            Dim DtlsID As NullReferenceException
            ' When the XML yields no tables, every write is skipped. The empty transaction is
            ' still committed and the function returns Nothing.
            If dsTrimQc.Tables.Count <> 0 Then

                cmd = New SqlCommand
                sqlPara = New SqlParameter
                With cmd
                    .Connection = SqlCon
                    .CommandText = "kTrimQcHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran

                End With
                Dim ParaQcno As SqlParameter
                ' Only row 0 of tblTrimQcHdr is read, so one call saves one QC pass.
                With dsTrimQc.Tables("tblTrimQcHdr").Rows(0)
                    sqlPara = cmd.Parameters.Add("@Qcsno", Val(.Item("QcsNo")))
                    sqlPara = cmd.Parameters.Add("@Finyear", Val(.Item("Finyear")))
                    ' QcNo is InputOutput and typed Int. An edit sends its existing number in, and
                    ' a "New" save reads back the number kTrimQcHdrSave assigns, after
                    ' ExecuteNonQuery.
                    ParaQcno = cmd.Parameters.Add("@QcNo", Val(.Item("QcNo")))
                    ParaQcno.Direction = ParameterDirection.InputOutput
                    ParaQcno.SqlDbType = SqlDbType.Int
                    sqlPara = cmd.Parameters.Add("@RecNo", Val(.Item("RecNO")))
                    sqlPara = cmd.Parameters.Add("@QcDt", .Item("QcDt"))
                    sqlPara = cmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    sqlPara = cmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    ' For any OpType other than "New", the flag 0 update runs before the header
                    ' procedure, so it works against the QC pass as stored before this save.
                    If Trim(.Item("OpType")) <> "New" Then
                        ' CType of the Double from Val rounds halves to even, so a QcNo of "12.5"
                        ' becomes 12 and "13.5" becomes 14.
                        intqcNoReturn = CType(Val(.Item("QcNo")), Integer)
                        TrimQcUpdDtl(intqcNoReturn, 0, CType(Val(.Item("RecNO")), Long), Type)
                    End If

                    cmd.ExecuteNonQuery()
                    ' For "New" the number comes from the output parameter. For other OpTypes,
                    ' intqcNoReturn keeps the header QcNo set above.
                    If Trim(.Item("OpType")) = "New" Then
                        intqcNoReturn = CType(ParaQcno.Value, Integer)
                    End If
                End With
                ' A NullReferenceException in this block, such as when the dataset has no
                ' tblTrimQcDtl table, is caught and ignored. The header save and the flag 1 update
                ' below still go through.
                Try
                    If dsTrimQc.Tables("tblTrimQcDtl").Rows.Count <> 0 Then
                        With dsTrimQc.Tables("tblTrimQcDtl")
                            ' Each detail row is a separate kTrimQcDtlsave call in the same
                            ' transaction. A SqlException on any row jumps to the outer handler
                            ' and rolls back the header and the earlier rows too.
                            For RowNo = 0 To (.Rows.Count) - 1

                                cmd = New SqlCommand
                                sqlPara = New SqlParameter

                                cmd.Connection = SqlCon
                                cmd.CommandText = "kTrimQcDtlsave"
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.Transaction = sqlTran

                                ' Every detail row is linked to intqcNoReturn, the number the
                                ' header save settled on, not to any QcNo in the detail table.
                                sqlPara = cmd.Parameters.Add("@QcNo", Val(intqcNoReturn))
                                ' SLNO is sent as trimmed text, while RecSLNO goes through Val,
                                ' which keeps only a leading number: "7A" becomes 7 and "A7"
                                ' becomes 0.
                                sqlPara = cmd.Parameters.Add("@SLNO", Trim((.Rows(RowNo)("SLNO"))))
                                sqlPara = cmd.Parameters.Add("@RecSLNO", Val((.Rows(RowNo)("RecSLNO"))))
                                ' Quantities pass through Val and then Double, so a blank or
                                ' non-numeric string is sent as 0 instead of raising an error.
                                sqlPara = cmd.Parameters.Add("@QcQty", CType(Val(.Rows(RowNo)("qcQty")), Double))
                                sqlPara = cmd.Parameters.Add("@QcQtyA", CType(Val(.Rows(RowNo)("QcQtyA")), Double))
                                sqlPara = cmd.Parameters.Add("@QcQtyB", CType(Val(.Rows(RowNo)("QcQtyB")), Double))
                                sqlPara = cmd.Parameters.Add("@ExcessQty", CType(Val(.Rows(RowNo)("ExcessQty")), Double))
                                sqlPara = cmd.Parameters.Add("@Shortage", CType(Val(.Rows(RowNo)("Shortage")), Double))
                                sqlPara = cmd.Parameters.Add("@Reason", Trim(.Rows(RowNo)("Reason")))
                                sqlPara = cmd.Parameters.Add("@Reject", CType(Val(.Rows(RowNo)("Reject")), Double))
                                sqlPara = cmd.Parameters.Add("@Unit", Trim(.Rows(RowNo)("Unit")))
                                sqlPara = cmd.Parameters.Add("@ActQty", CType(Val(.Rows(RowNo)("ActQty")), Double))
                                sqlPara = cmd.Parameters.Add("@ActQcQtyA", CType(Val(.Rows(RowNo)("ActQcQtyA")), Double))
                                sqlPara = cmd.Parameters.Add("@ActQcQTyB", CType(Val(.Rows(RowNo)("ActQcQtyB")), Double))
                                sqlPara = cmd.Parameters.Add("@ActRejQty", CType(Val(.Rows(RowNo)("ActRejQty")), Double))
                                sqlPara = cmd.Parameters.Add("@ActExcessQty", CType(Val(.Rows(RowNo)("ActExcessQty")), Double))
                                sqlPara = cmd.Parameters.Add("@BinNo", Trim(.Rows(RowNo)("BinNo")))
                                sqlPara = cmd.Parameters.Add("@Rowtype", Trim(.Rows(RowNo)("RowType")))
                                ' Each row carries its own OpType, read separately from the
                                ' header's OpType.
                                sqlPara = cmd.Parameters.Add("@OpType", Trim(.Rows(RowNo)("OpType")))

                                cmd.ExecuteNonQuery()

                            Next
                        End With
                    End If
                Catch DtlsID
                End Try
                ' The flag 1 update runs after all detail rows are written, whether or not the
                ' detail table had rows. It is skipped only when the header OpType is "Delete".
                If Trim(dsTrimQc.Tables("tblTrimQcHdr").Rows(0)("OpType")) <> "Delete" Then
                    TrimQcUpdDtl(intqcNoReturn, 1, CType(Val(dsTrimQc.Tables("tblTrimQcHdr").Rows(0)("RecNO")), Long), Type)
                End If
                ' Assigning the Integer to the String result converts it to digits, so 42 is
                ' returned as "42".
                kTrimQcSave = intqcNoReturn
            End If
            ' Commit is reached once every step above has succeeded, or when the detail block
            ' ended in an ignored NullReferenceException.
            sqlTran.Commit()
        Catch ex1 As System.Data.SqlClient.SqlException
            ' Rollback undoes the header, the detail rows and any TrimQcUpdDtl work done so far,
            ' because all of them ran on sqlTran.
            sqlTran.Rollback()
            kTrimQcSave = ex1.Message
        Finally
            ' Finally clears the shared sqlTran so later methods do not pick up a finished
            ' transaction, then DisposeConnect releases SqlCon.
            cmd = Nothing
            sqlTran = Nothing
            sqlPara = Nothing
            DisposeConnect()
        End Try

    End Function

    Public Function TrimQcUpdDtl(ByVal lngQcNO As Long, ByVal Type As Integer, ByVal lngRecNO As Long, ByVal QcType As Integer) As System.Xml.XmlDocument
        Dim cmd As SqlClient.SqlCommand
        Dim sqlPara As SqlClient.SqlParameter = New SqlParameter
        DS = New DataSet
        Try
            cmd = New SqlClient.SqlCommand
            sqlPara = New SqlClient.SqlParameter

            With cmd
                If QcType = 0 Then
                    .Connection = SqlCon
                    .CommandText = "kTrimQcUpdate"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran

                Else
                    .Connection = SqlCon
                    .CommandText = "kMultiTrimQcUpdate"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran

                End If


                sqlPara = cmd.Parameters.Add("@QcNO", Val(lngQcNO))
                sqlPara = cmd.Parameters.Add("@IntType", Val(Type))
                sqlPara = cmd.Parameters.Add("@RecNO", Val(lngRecNO))

            End With

            ' Fill runs the procedure on the transaction set above. Each result set the procedure
            ' returns becomes one table in DS, and a procedure that returns none leaves DS empty.
            SqlDataAdap = New SqlClient.SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)

            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception
            ' A bare Throw rethrows with the original stack, so the caller's SqlException handler
            ' still sees the database error and rolls back.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs kTrimQcEdit for one QC number and returns its result sets as XML. It opens its own
    ''' connection, uses no transaction, and releases the connection on both success and failure.
    ''' </summary>
    <WebMethod(Description:="Trim Edit QCPass")> _
      Public Function TrimQcEdit(ByVal lngQcNO As Long, ByVal RecType As String) As System.Xml.XmlDocument
        Dim cmd As New SqlClient.SqlCommand
        Dim sqlPara As New SqlClient.SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            cmd = New SqlClient.SqlCommand
            sqlPara = New SqlClient.SqlParameter
            SqlDataAdap = New SqlClient.SqlDataAdapter

            With cmd
                .Connection = SqlCon
                .CommandText = "kTrimQcEdit"
                .CommandType = CommandType.StoredProcedure
            End With

            ' lngQcNO passes through Val, so it is sent as a Double-typed parameter. RecType is
            ' trimmed, so " A " is sent as "A".
            sqlPara = cmd.Parameters.Add("@QcNO", Val(lngQcNO))
            sqlPara = cmd.Parameters.Add("@Type", Trim(RecType))

            SqlDataAdap = New SqlClient.SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            ' DisposeConnect runs right after Fill, before the XML is built, so the connection is
            ' not held while GetXMLDoc works.
            DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)

            Return xmlDoc
        Catch ex As Exception
            ' The connection is released on the error path as well, and then the exception goes
            ' back to the web service caller unchanged.
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Follows the same steps as TrimQcEdit but runs kMultiTrimQcEdit.
    ''' </summary>
    <WebMethod(Description:="Multi Trim Edit QCPass")> _
   Public Function MultiTrimQcEdit(ByVal lngQcNO As Long, ByVal RecType As String) As System.Xml.XmlDocument
        Dim cmd As New SqlClient.SqlCommand
        Dim sqlPara As New SqlClient.SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            cmd = New SqlClient.SqlCommand
            sqlPara = New SqlClient.SqlParameter
            SqlDataAdap = New SqlClient.SqlDataAdapter

            With cmd
                .Connection = SqlCon
                .CommandText = "kMultiTrimQcEdit"
                .CommandType = CommandType.StoredProcedure
            End With

            sqlPara = cmd.Parameters.Add("@QcNO", Val(lngQcNO))
            sqlPara = cmd.Parameters.Add("@Type", Trim(RecType))

            SqlDataAdap = New SqlClient.SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)

            Return xmlDoc
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes a QC pass in one transaction. It runs the flag 0 update through TrimQcUpdDtl first,
    ''' then kTrimQcDel. It returns Nothing on success and the SqlException message after a
    ''' rollback. Type selects the single or multi update procedure as in kTrimQcSave.
    ''' </summary>
    <WebMethod(Description:="Trim QcPass Delete")> _
    Public Function DeleteQc(ByVal lngQCNo As Long, ByVal lngRecNo As Long, ByVal Type As Integer) As String
        Dim cmd As SqlCommand
        Dim sqlPara As New SqlParameter
        Dim RowNo As Integer
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            cmd = New SqlCommand
            sqlPara = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "kTrimQcDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            sqlPara = cmd.Parameters.Add("@QcNo", Val(lngQCNo))
            SqlDataAdap = New SqlClient.SqlDataAdapter(cmd)
            ' The flag 0 update runs before kTrimQcDel and on the same transaction, so both commit
            ' or roll back together.
            TrimQcUpdDtl(lngQCNo, 0, lngRecNo, Type)
            cmd.ExecuteNonQuery()
            ' No result value is assigned on this path, so a successful delete returns Nothing.
            sqlTran.Commit()
        Catch ex1 As System.Data.SqlClient.SqlException
            sqlTran.Rollback()
            DeleteQc = ex1.Message
        Finally
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Runs kTrimRetNew with a receipt number and type and returns its result sets as XML. It opens
    ''' and releases its own connection, with no transaction.
    ''' </summary>
    <WebMethod(Description:="Trim New Return")> _
     Public Function TrimRetNew(ByVal lngRecNO As Long, ByVal RecType As String) As System.Xml.XmlDocument
        Dim cmd As New SqlClient.SqlCommand()
        Dim sqlPara As New SqlClient.SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            cmd = New SqlClient.SqlCommand()
            sqlPara = New SqlClient.SqlParameter()
            SqlDataAdap = New SqlClient.SqlDataAdapter()

            With cmd
                .Connection = SqlCon
                .CommandText = "kTrimRetNew"
                .CommandType = CommandType.StoredProcedure
            End With

            sqlPara = cmd.Parameters.Add("@RecNO", Val(lngRecNO))
            sqlPara = cmd.Parameters.Add("@Type", Trim(RecType))

            SqlDataAdap = New SqlClient.SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)

            Return xmlDoc
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Follows the same steps as TrimRetNew but runs kMultiTrimRetNew.
    ''' </summary>
    <WebMethod(Description:="Multi Trim New Return")> _
  Public Function MultiTrimRetNew(ByVal lngRecNO As Long, ByVal RecType As String) As System.Xml.XmlDocument
        Dim cmd As New SqlClient.SqlCommand()
        Dim sqlPara As New SqlClient.SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            cmd = New SqlClient.SqlCommand()
            sqlPara = New SqlClient.SqlParameter()
            SqlDataAdap = New SqlClient.SqlDataAdapter()

            With cmd
                .Connection = SqlCon
                .CommandText = "kMultiTrimRetNew"
                .CommandType = CommandType.StoredProcedure
            End With

            sqlPara = cmd.Parameters.Add("@RecNO", Val(lngRecNO))
            sqlPara = cmd.Parameters.Add("@Type", Trim(RecType))

            SqlDataAdap = New SqlClient.SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)

            Return xmlDoc
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs kTrimRetEdit for one return number. lngRetNo is an Integer here, unlike the Long
    ''' numbers other methods take, so values above 2,147,483,647 cannot be passed.
    ''' </summary>
    <WebMethod(Description:="Trim Return Edit")> _
   Public Function TrimReturnEdit(ByVal lngRetNo As Integer, ByVal type As String) As System.Xml.XmlDocument
        Dim cmd As New SqlClient.SqlCommand
        Dim sqlPara As New SqlClient.SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            cmd = New SqlClient.SqlCommand
            sqlPara = New SqlClient.SqlParameter

            With cmd
                .Connection = SqlCon
                .CommandText = "kTrimRetEdit"
                .CommandType = CommandType.StoredProcedure
            End With

            sqlPara = cmd.Parameters.Add("@RetNo", Val(lngRetNo))
            sqlPara = cmd.Parameters.Add("@Type", Trim(type))

            SqlDataAdap = New SqlClient.SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)

            Return xmlDoc
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Follows the same steps as TrimReturnEdit but runs kMultiTrimRetEdit, and its number is also
    ''' an Integer.
    ''' </summary>
    <WebMethod(Description:="Multi Trim Return Edit")> _
Public Function MultiTrimReturnEdit(ByVal lngRetNo As Integer, ByVal type As String) As System.Xml.XmlDocument
        Dim cmd As New SqlClient.SqlCommand
        Dim sqlPara As New SqlClient.SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            cmd = New SqlClient.SqlCommand
            sqlPara = New SqlClient.SqlParameter

            With cmd
                .Connection = SqlCon
                .CommandText = "kMultiTrimRetEdit"
                .CommandType = CommandType.StoredProcedure
            End With

            sqlPara = cmd.Parameters.Add("@RetNo", Val(lngRetNo))
            sqlPara = cmd.Parameters.Add("@Type", Trim(type))

            SqlDataAdap = New SqlClient.SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)

            Return xmlDoc
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
#End Region

#End Region

End Class
