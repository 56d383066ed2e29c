Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web.HttpContext
Imports System.Web.HttpApplication
Imports System.Web.Security
Imports System.Object

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region " Web Services Designer Generated Code "

#End Region

#Region " Raising the Loading Fabric Stock Web Services"

   ''' <summary>
   ''' Fetches trim return print data for one return number from kTrimRetPrint and returns it as an
   ''' XmlDocument built by GetXMLDoc. Results pass through the class-level DS and SqlDataAdap
   ''' fields, which are replaced on every call. The command uses the class-level SqlCon between
   ''' MakeConnect and DisposeConnect, and exceptions are rethrown unchanged.
   ''' </summary>
   <WebMethod(Description:="Trim Return Print")> _
   Public Function TrimRetPrint(ByVal lngRetNo As Long) As XmlDocument
      Dim Cmd As SqlCommand
      Dim param As New SqlParameter
      DS = New DataSet
      MakeConnect()
      Try
         Cmd = New SqlCommand
         param = New SqlParameter
         SqlDataAdap = New SqlDataAdapter
         With Cmd
            .Connection = SqlCon
            .CommandText = "kTrimRetPrint"
            .CommandType = CommandType.StoredProcedure
         End With
         ' Val turns the Long into a Double, so @RetNO is bound as a floating-point value.
         param = Cmd.Parameters.Add("@RetNO", Val(lngRetNo))
         SqlDataAdap = New SqlDataAdapter(Cmd)
         SqlDataAdap.Fill(DS)

         TrimRetPrint = New XmlDocument
         TrimRetPrint = GetXMLDoc(DS)
         Return TrimRetPrint

      Catch ex As Exception
         Throw
      Finally
         DisposeConnect()
      End Try
   End Function

   <WebMethod(Description:="Trim Issue Print")> _
    Public Function TrimIssPrint(ByVal lngIssNo As Long) As XmlDocument
        Dim Cmd As SqlCommand
        Dim param As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            Cmd = New SqlCommand
            param = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With Cmd
                .Connection = SqlCon
                .CommandText = "kTrimIssPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            param = Cmd.Parameters.Add("@IssueNO", Val(lngIssNo))
            SqlDataAdap = New SqlDataAdapter(Cmd)
            SqlDataAdap.Fill(DS)

            TrimIssPrint = New XmlDocument
            TrimIssPrint = GetXMLDoc(DS)
            Return TrimIssPrint

        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
   End Function

#End Region

#Region "Report Customazation"

    ''' <summary>
    ''' Runs KFieldRet without parameters. Each result set becomes a table of the class-level DS,
    ''' and GetXMLDoc turns the whole set into one XmlDocument.
    ''' </summary>
    <WebMethod(Description:="Fields Custumazation")> _
    Public Function RepCustom() As XmlDocument
        Dim Cmd As SqlCommand
        Dim param As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            Cmd = New SqlCommand
            param = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With Cmd
                .Connection = SqlCon
                .CommandText = "KFieldRet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlDataAdap = New SqlDataAdapter(Cmd)
            SqlDataAdap.Fill(DS)
            RepCustom = New XmlDocument
            RepCustom = GetXMLDoc(DS)
            Return RepCustom
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Saves report field settings from two decoded tables in one transaction on the class-level
    ''' sqlTran. Every FabFldSave row goes to KFabRepCustomSave, then every TrimFldSave row goes to
    ''' KTrimRepCustomSave. A SqlException rolls back both tables' rows and returns the exception's
    ''' full text. On success the return value is never assigned and comes back as Nothing. Only
    ''' SqlException is caught here.
    ''' </summary>
    <WebMethod(Description:="Field Customazation Save")> _
    Public Function RepCustomSave(ByVal XmlDoc As XmlDocument) As String
        Dim Cmd As SqlCommand
        Dim param As New SqlParameter
        ' This local DS hides the class-level DS field for the rest of the method.
        Dim DS As New DataSet
        Dim i As Integer
        DS = RetDataSet(XmlDoc)
        MakeConnect()
        Try
            sqlTran = SqlCon.BeginTransaction()
            ' Both tables must be present: a missing one makes Tables(...) Nothing and throws on
            ' Rows. The spelling "FabFLdSave" on the next line reaches the same table, because
            ' DataSet table-name lookup falls back to case-insensitive matching.
            For i = 0 To DS.Tables("FabFldSave").Rows.Count - 1
                With DS.Tables("FabFLdSave").Rows(i)
                    Cmd = New SqlCommand
                    param = New SqlParameter
                    Cmd.Connection = SqlCon
                    Cmd.CommandText = "KFabRepCustomSave"
                    Cmd.Transaction = sqlTran
                    Cmd.CommandType = CommandType.StoredProcedure
                    ' ID passes through Val, so a blank or non-numeric ID is sent as 0; every
                    ' other field is sent as trimmed text.
                    Cmd.Parameters.Add("@ID", Val(.Item("ID")))
                    Cmd.Parameters.Add("@FabType", Trim(.Item("FabType")))
                    Cmd.Parameters.Add("@Content", Trim(.Item("Content")))
                    Cmd.Parameters.Add("@Weave", Trim(.Item("Weave")))
                    Cmd.Parameters.Add("@ItemCode", Trim(.Item("ItemCode")))
                    Cmd.Parameters.Add("@Usercode", Trim(.Item("UserCode")))
                    Cmd.Parameters.Add("@Reference", Trim(.Item("Reference")))
                    Cmd.Parameters.Add("@Counts", Trim(.Item("Counts")))
                    Cmd.Parameters.Add("@Color", Trim(.Item("Color")))
                    Cmd.Parameters.Add("@Width", Trim(.Item("Width")))
                    Cmd.ExecuteNonQuery()
                End With
            Next
            For i = 0 To DS.Tables("TrimFldSave").Rows.Count - 1
                With DS.Tables("TrimFLdSave").Rows(i)
                    Cmd = New SqlCommand
                    param = New SqlParameter
                    Cmd.Connection = SqlCon
                    Cmd.CommandText = "KTrimRepCustomSave"
                    Cmd.Transaction = sqlTran
                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.Parameters.Add("@ID", Val(.Item("ID")))
                    Cmd.Parameters.Add("@OrderNo", Trim(.Item("OrderNo")))
                    Cmd.Parameters.Add("@Style", Trim(.Item("Style")))
                    Cmd.Parameters.Add("@ItemType", Trim(.Item("ItemType")))
                    Cmd.Parameters.Add("@ItemDesc", Trim(.Item("ItemDesc")))
                    Cmd.Parameters.Add("@Content", Trim(.Item("Content")))
                    Cmd.Parameters.Add("@ItColor", Trim(.Item("Itcolor")))
                    Cmd.Parameters.Add("@ItSize", Trim(.Item("Itsize")))
                    Cmd.Parameters.Add("@ItStyle", Trim(.Item("ItStyle")))
                    Cmd.Parameters.Add("@ItemCode", Trim(.Item("ItemCode")))
                    Cmd.Parameters.Add("@UserCode", Trim(.Item("UserCode")))
                    Cmd.ExecuteNonQuery()
                End With
            Next
            sqlTran.Commit()

        Catch ex As SqlException
            sqlTran.Rollback()
            RepCustomSave = ex.ToString
        Finally
            DisposeConnect()
        End Try

    End Function
#End Region

#Region "Fabric IPO Request Print"

    <WebMethod(Description:="Fabric IPO Req Print")> _
    Public Function FabricRequestIPO(ByVal lngIPONO As Long, _
                                     ByVal lngType As Integer, ByVal strcond As String) As XmlDocument
        Dim Cmd As SqlCommand
        Dim param As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            Cmd = New SqlCommand
            param = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With Cmd
                .Connection = SqlCon
                .CommandText = "FabricRequestIPO"
                .CommandType = CommandType.StoredProcedure
            End With
            param = Cmd.Parameters.Add("@IPONO", Val(lngIPONO))
            param = Cmd.Parameters.Add("@intType", Val(lngType))
            param = Cmd.Parameters.Add("@strCond", Trim(strcond))
            SqlDataAdap = New SqlDataAdapter(Cmd)
            SqlDataAdap.Fill(DS)

            FabricRequestIPO = New XmlDocument
            FabricRequestIPO = GetXMLDoc(DS)
            Return FabricRequestIPO

        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try


    End Function

    ''' <summary>
    ''' Trim counterpart of FabricRequestIPO: the same three parameters go to the TrimRequestIPO
    ''' procedure, and GetXMLDoc converts the result.
    ''' </summary>
    <WebMethod(Description:="Trim IPO Req Print")> _
    Public Function TrimRequestIPO(ByVal lngIPONO As Long, _
                                   ByVal lngType As Integer, ByVal strcond As String) As XmlDocument
        Dim Cmd As SqlCommand
        Dim param As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            Cmd = New SqlCommand
            param = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With Cmd
                .Connection = SqlCon
                .CommandText = "TrimRequestIPO"
                .CommandType = CommandType.StoredProcedure
            End With
            param = Cmd.Parameters.Add("@IPONO", Val(lngIPONO))
            param = Cmd.Parameters.Add("@intType", Val(lngType))
            param = Cmd.Parameters.Add("@strCond", Trim(strcond))
            SqlDataAdap = New SqlDataAdapter(Cmd)
            SqlDataAdap.Fill(DS)

            TrimRequestIPO = New XmlDocument
            TrimRequestIPO = GetXMLDoc(DS)
            Return TrimRequestIPO

        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function
#End Region

#Region "New Version of the Production Posting"

    ''' <summary>
    ''' Saves one daily production entry in one transaction on the class-level sqlTran. The decoded
    ''' document must hold three tables in order: a single header row, then colour lines, then size
    ''' lines. The header is saved first to obtain the production number. Next come the colour and
    ''' size lines, the type 1 update procedures and the work order's actual production date, and
    ''' CheckForDeletion may then veto the whole save. The method returns the production number as
    ''' text or a message.
    ''' </summary>
    <WebMethod(Description:="New Daily Production Save")> _
    Public Function NewDailyProdSave(ByVal xmlDoc As XmlDocument, ByVal ColorCond As String) As String

        Dim CmdHdr As SqlCommand
        Dim DSHdr As DataSet
        Dim HdrPrm As SqlParameter
        Dim DSDtl As DataSet
        Dim RowCount As Integer
        Dim i, ProdNo As Long
        Dim PrmDtl As SqlParameter
        Dim SiDA As New SqlDataAdapter
        DSHdr = New DataSet
        HdrPrm = New SqlParameter
        DSDtl = New DataSet("tblProdDtl")
        DSDtl = RetDataSet(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            CmdHdr = New SqlCommand
            HdrPrm = New SqlParameter
            With CmdHdr
                .Connection = SqlCon
                .CommandText = "rDlyProdHdrSave"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            With DSDtl.Tables(0).Rows(0)
                HdrPrm = CmdHdr.Parameters.Add("@ProdDt", .Item("ProdDt"))
                HdrPrm = CmdHdr.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                HdrPrm = CmdHdr.Parameters.Add("@WoNo", Val(.Item("WoNo")))
                HdrPrm = CmdHdr.Parameters.Add("@Type", Trim(.Item("Type")))
                HdrPrm = CmdHdr.Parameters.Add("@VendorId", Trim(.Item("VendorId")))
                HdrPrm = CmdHdr.Parameters.Add("@DelDt", .Item("DelDt"))
                HdrPrm = CmdHdr.Parameters.Add("@OpType", Trim(.Item("OpType")))
                HdrPrm = CmdHdr.Parameters.Add("@EntryType", Val(.Item("EntryType")))
                HdrPrm = CmdHdr.Parameters.Add("@ProdProcessId", Val(.Item("ProdProcessId")))
                HdrPrm = CmdHdr.Parameters.Add("@CurrUnitID", Val(.Item("CurrUnitID")))
                HdrPrm = CmdHdr.Parameters.Add("@Issuedto", Val(.Item("IssuedTo")))
                HdrPrm = CmdHdr.Parameters.Add("@Preworker", Val(.Item("Preworker")))
                HdrPrm = CmdHdr.Parameters.Add("@Absworker", Val(.Item("Absworker")))
                ' @ProdNo is input/output: an edit sends its existing number, and a "New" entry
                ' reads the number back after the call.
                HdrPrm = CmdHdr.Parameters.Add("@ProdNo", Val(.Item("ProdNo")))
                HdrPrm.Direction = ParameterDirection.InputOutput
                HdrPrm.DbType = DbType.Int64
                ' For an edit, NewUpdateDailyProd runs with type 0 against the existing ProdNo
                ' before the header and lines are saved again. It must come before these saves,
                ' which are followed later by the type 1 call.
                If Trim(.Item("OpType")) <> "New" Then
                    NewUpdateDailyProd(Val(.Item("ProdNo")), Val(.Item("ProdProcessId")), Val(.Item("PrevProdProcessId")), 0, Trim(.Item("FirstProc")))
                End If
                CmdHdr.ExecuteNonQuery()
                If Trim(.Item("OpType")) = "New" Then
                    ProdNo = HdrPrm.Value
                Else
                    ProdNo = Val(.Item("ProdNo"))
                End If
            End With

            'Insert Detail Qty Wise
            CmdHdr = New SqlCommand
            HdrPrm = New SqlParameter
            With CmdHdr
                .Connection = SqlCon
                .CommandText = "rDlyProdColorDtlSave"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' The same command object serves every colour line. Parameters.Clear after each
            ' execution stops the next row from adding a second set of same-named parameters. An
            ' empty table 1 skips the loop, and no colour lines are saved.
            For i = 0 To DSDtl.Tables(1).Rows.Count - 1
                With DSDtl.Tables(1).Rows(i)
                    HdrPrm = CmdHdr.Parameters.Add("@ProdNo", Val(ProdNo))
                    HdrPrm = CmdHdr.Parameters.Add("@LineId", Trim(.Item("LineId")))
                    HdrPrm = CmdHdr.Parameters.Add("@Color", Trim(.Item("Color")))
                    HdrPrm = CmdHdr.Parameters.Add("@ColorSlNo", Val(.Item("ColorSlNo")))
                    HdrPrm = CmdHdr.Parameters.Add("@TotQty", Val(.Item("TotQty")))
                    HdrPrm = CmdHdr.Parameters.Add("@RetQty", Val(.Item("RetQty")))
                    HdrPrm = CmdHdr.Parameters.Add("@nRate", Val(.Item("nRate")))
                    HdrPrm = CmdHdr.Parameters.Add("@Amount", Val(.Item("Amount")))
                    HdrPrm = CmdHdr.Parameters.Add("@Wono", Val(.Item("WoNo")))
                    HdrPrm = CmdHdr.Parameters.Add("@Wrkd", Val(.Item("Wrkd")))
                    CmdHdr.ExecuteNonQuery()
                    CmdHdr.Parameters.Clear()
                End With
            Next

            ' The size lines reuse CmdHdr under a new procedure name. Its parameter collection is
            ' already empty, either cleared after the last colour line or never filled when table
            ' 1 had no rows.
            With CmdHdr
                .Connection = SqlCon
                .CommandText = "rDlyProdSizeDtlSave"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            For i = 0 To DSDtl.Tables(2).Rows.Count - 1
                With DSDtl.Tables(2).Rows(i)
                    HdrPrm = CmdHdr.Parameters.Add("@ProdNo", Val(ProdNo))
                    HdrPrm = CmdHdr.Parameters.Add("@Color", Trim(.Item("Color")))
                    HdrPrm = CmdHdr.Parameters.Add("@ColorSlNo", Val(.Item("ColorSlNo")))
                    HdrPrm = CmdHdr.Parameters.Add("@ASize", Trim(.Item("ASize")))
                    HdrPrm = CmdHdr.Parameters.Add("@SizeSlNo", Val(.Item("SizeSlNo")))
                    HdrPrm = CmdHdr.Parameters.Add("@nQty", Val(.Item("nQty")))
                    CmdHdr.ExecuteNonQuery()
                    CmdHdr.Parameters.Clear()
                End With
            Next
            With DSDtl.Tables(0).Rows(0)
                ' The type 1 update uses the final ProdNo, so a new entry passes the number
                ' returned by the header procedure.
                NewUpdateDailyProd(Val(ProdNo), Val(.Item("ProdProcessId")), Val(.Item("PrevProdProcessId")), 1, Trim(.Item("FirstProc")))
                PostActProdDate(Val(.Item("WoNo")))
                ' When NextProc is "N", CheckForDeletion decides whether the save may stand. A
                ' False result rolls back everything, the header included, and returns "Next
                ' Process Has Been Made" instead of a number.
                If Trim(.Item("NextProc")) = "N" Then
                    If CheckForDeletion(Val(.Item("WoNo")), Val(.Item("ProdProcessId")), Val(.Item("NextProdProcessId")), Trim(ColorCond), Trim(DSDtl.Tables(0).Rows(0).Item("FirstProc"))) = False Then
                        sqlTran.Rollback()
                        Return "Next Process Has Been Made"
                    End If
                End If

            End With
            sqlTran.Commit()
            Return ProdNo

        Catch ex As SqlException
            sqlTran.Rollback()
            Return ex.Message
        Finally
            HdrPrm = Nothing
            CmdHdr = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Runs the production update procedures for one production number on the class-level SqlCon
    ''' and sqlTran, so a transaction must be open on sqlTran as in NewDailyProdSave.
    ''' rDlyProdSizeUpdate and rDlyProdColorCurUpdate always run with intType.
    ''' rDlyProdColorPrevUpdate also runs, with the current and previous process ids, only when
    ''' blnFst trims to "N". For example, FirstProc "Y" runs two procedures and "N" runs three.
    ''' </summary>
    Private Sub NewUpdateDailyProd(ByVal lngProdNo As Long, ByVal CurProdProcessId As Long, ByVal PrevProdProcessId As Long, ByVal intType As Short, _
                                     ByVal blnFst As String)
        Dim Cmd As New SqlCommand
        Dim param As New SqlParameter

        With Cmd
            .Connection = SqlCon
            .CommandText = "rDlyProdSizeUpdate"
            .CommandType = CommandType.StoredProcedure
            .Transaction = sqlTran
        End With

        param = Cmd.Parameters.Add("@ProdNo", Val(lngProdNo))
        param = Cmd.Parameters.Add("@IntType", Val(intType))
        Cmd.ExecuteNonQuery()

        Cmd = New SqlCommand
        param = New SqlParameter
        With Cmd
            .Connection = SqlCon
            .CommandText = "rDlyProdColorCurUpdate"
            .CommandType = CommandType.StoredProcedure
            .Transaction = sqlTran
        End With

        param = Cmd.Parameters.Add("@ProdNo", Val(lngProdNo))
        param = Cmd.Parameters.Add("@IntType", Val(intType))
        Cmd.ExecuteNonQuery()
        ' The check is exact and case-sensitive, so "n" or an empty value skips the
        ' previous-process update.
        If Trim(blnFst) = "N" Then
            Cmd = New SqlCommand
            param = New SqlParameter
            With Cmd
                .Connection = SqlCon
                .CommandText = "rDlyProdColorPrevUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            param = Cmd.Parameters.Add("@ProdNo", Val(lngProdNo))
            param = Cmd.Parameters.Add("@CurProdProcessId", Val(CurProdProcessId))
            param = Cmd.Parameters.Add("@PrevProdProcessId", Val(PrevProdProcessId))
            param = Cmd.Parameters.Add("@IntType", Val(intType))
            Cmd.ExecuteNonQuery()
        End If
    End Sub
#End Region


End Class
