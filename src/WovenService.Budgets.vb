' Budget and bill-of-materials routines of the web service, all working through connection,
' transaction, adapter and dataset fields shared across the partial class. BudRetNew and
' BudRetEdit open a connection, fill a dataset from one stored procedure, close the connection and
' return the data as XML. KBudgetSave goes the other way: it turns a posted XML document into a
' dataset, then writes the budget header and its fabric, trim and process detail rows in one local
' transaction, committing everything or rolling everything back. BOMPosting and WoOrderProcAssign
' are not web methods and open nothing themselves; they run on the class-level SqlCon and sqlTran,
' so a caller must open the connection and begin that transaction first, and must commit it
' afterwards.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web.HttpContext
Imports Microsoft.VisualBasic
Imports System.Management
Imports System
Imports System.Configuration.ConfigurationSettings
Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Rebuilds the BOM of one work order in three steps on bBomRet: Del, then FabUpd, then
    ''' TrimRet, which returns trim rows. A required quantity is computed here for each trim row and
    ''' written through bBomTrimUpd. Every step uses the shared sqlTran, so nothing is final until
    ''' the caller commits. Each step has its own Catch, which returns the SqlException message at
    ''' once and so skips every later step. Exceptions of other types are not caught and propagate.
    ''' </summary>
    Public Function BOMPosting(ByVal lngWONo As Long, ByVal lngOrderid As Long) As String
        Dim SqlCmd As SqlCommand
        Dim SqlPara As New SqlParameter
        Dim IntRetVal As Integer
        Dim StrTrim As String

        Try

            'Deleting BOM

            SqlCmd = New SqlCommand
            SqlPara = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "bBomRet"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            ' The same stored procedure is called three times, and only @Optype tells the calls
            ' apart.
            SqlPara = SqlCmd.Parameters.Add("@Optype", "Del")
            SqlPara = SqlCmd.Parameters.Add("@WoNo", Val(lngWONo))
            IntRetVal = SqlCmd.ExecuteNonQuery()

        Catch SqlExp As SqlException
            Return (SqlExp.Message)
        End Try


        Try
            SqlCmd = New SqlCommand
            SqlPara = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "bBomRet"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' This step runs only if the delete step raised no SqlException. The same work order
            ' number is passed again.
            SqlPara = SqlCmd.Parameters.Add("@Optype", "FabUpd")
            SqlPara = SqlCmd.Parameters.Add("@WoNo", Val(lngWONo))
            IntRetVal = SqlCmd.ExecuteNonQuery()
        Catch SqlExp As SqlException
            Return (SqlExp.Message)
        End Try


        Try
            'Inserting BOM 
            SqlCmd = New SqlCommand
            SqlPara = New SqlParameter
            ' DS and SqlDataAdap are class-level fields, so filling them here replaces whatever an
            ' earlier call left in them.
            DS = New DataSet

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "bBomRet"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            SqlPara = SqlCmd.Parameters.Add("@Optype", "TrimRet")
            SqlPara = SqlCmd.Parameters.Add("@WoNo", Val(lngWONo))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)

            ' Only the first result table is read, one trim line per row. A column missing from a
            ' row throws outside the SqlException catch and propagates.
            If DS.Tables.Count <> 0 Then
                'updating in bomtrim
                '****************for trim*************
                For intCol As Long = 0 To DS.Tables(0).Rows.Count - 1
                    Dim dr_Bom As DataRow
                    dr_Bom = DS.Tables(0).Rows(intCol)

                    Dim QtyCmd As String
                    Dim DsGetQ As DataSet

                    Dim dblCons As Double
                    Dim dblQty As Double
                    Dim strCons As String
                    Dim strTotQty As String
                    Dim QtyPcs As Double
                    Dim QtyTotPcs As Double
                    Dim strPrdQty As String
                    Dim dblPrdQty As Double
                    Dim strQtyPcs As String
                    Dim strTotValue As String
                    Dim StrPcs As String

                    ' Starts from the work order's total WOQty, and IsNull makes an order with no
                    ' detail lines sum to 0 instead of NULL. The work order number is numeric and
                    ' is concatenated into the text, while the colour and size filters below are
                    ' passed as parameters.
                    QtyCmd = "Select IsNull( Sum(WOQty), 0) as TotQty from tblwodtl where Wono=" & Val(lngWONo)

                    ' Narrows the sum to the trim's colour and size when the row carries them. If
                    ' both are set, both filter; if one is set, only that one filters; if neither
                    ' is set, the whole work order total is used. Example: Color 'Red' with an
                    ' empty ASize sums the red lines of every size.
                    If Len(dr_Bom.Item("Color")) <> 0 And Len(dr_Bom.Item("ASize")) <> 0 Then
                        QtyCmd = QtyCmd & " and Color=@Color and ASize=@ASize"
                    ElseIf Len(dr_Bom.Item("Color")) <> 0 Then
                        QtyCmd = QtyCmd & " and Color=@Color"
                    ElseIf Len(dr_Bom.Item("Asize")) <> 0 Then
                        QtyCmd = QtyCmd & " and ASize=@ASize"
                    End If

                    DsGetQ = New DataSet
                    DsGetQ.Clear()
                    SqlCmd = New SqlCommand
                    SqlPara = New SqlParameter
                    With SqlCmd
                        .Connection = SqlCon
                        .CommandText = QtyCmd
                        .CommandType = CommandType.Text
                        .Transaction = sqlTran
                    End With
                    ' A parameter is added only when its placeholder made it into the query text,
                    ' so the parameter list always matches the branch taken above. Values are
                    ' trimmed of spaces.
                    If InStr(QtyCmd, "@Color") <> 0 Then SqlCmd.Parameters.AddWithValue("@Color", Trim(dr_Bom.Item("Color")))
                    If InStr(QtyCmd, "@ASize") <> 0 Then SqlCmd.Parameters.AddWithValue("@ASize", Trim(dr_Bom.Item("Asize")))
                    SqlDataAdap = New SqlDataAdapter(SqlCmd)
                    SqlDataAdap.Fill(DsGetQ)

                    ' A missing table or row leaves QtyPcs at 0, which skips this trim line
                    ' entirely: no bBomTrimUpd call is made for it.
                    If DsGetQ.Tables.Count <> 0 Then
                        If DsGetQ.Tables(0).Rows.Count <> 0 Then
                            QtyPcs = Val(DsGetQ.Tables(0).Rows(0).Item("TotQty"))
                        Else
                            QtyPcs = 0
                        End If
                    Else
                        QtyPcs = 0
                    End If

                    If QtyPcs <> 0 Then
                        ' The required quantity is pieces times consumption, with consumption
                        ' first rounded to three decimals through Format. @Cons further down still
                        ' receives the unrounded value. Example: 100 pieces with Cons 0.25 give
                        ' 25.
                        QtyTotPcs = Val(QtyPcs) * CDbl(Format(Val(dr_Bom.Item("Cons")), "#0.000"))
                        ' A positive Divide scales the total down by that factor. Zero, a negative
                        ' value or non-numeric text leaves it undivided. Example: 25 / 12 =
                        ' 2.0833.
                        If Val(dr_Bom.Item("Divide")) > 0 Then
                            QtyTotPcs = QtyTotPcs / Val(dr_Bom.Item("Divide"))
                        End If
                        ' Rounds up to a whole number: if Math.Round lands below the value, it
                        ' rounded down, so one is added. Example: 2.0833 rounds to 2, which is
                        ' below, giving 3. 2.5 rounds to 2 under banker's rounding and also
                        ' becomes 3. An exact 3 stays 3.
                        If Math.Round(QtyTotPcs, 0) < Val(QtyTotPcs) Then
                            QtyTotPcs = Math.Round(QtyTotPcs, 0) + 1
                        Else
                            QtyTotPcs = Math.Round(QtyTotPcs, 0)
                        End If


                        Try
                            SqlCmd = New SqlCommand
                            SqlPara = New SqlParameter
                            With SqlCmd
                                .Connection = SqlCon
                                .CommandText = "bBomTrimUpd"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With

                            ' The plain fields (@Cons, @TotalQty) and the Act fields (@ActCons,
                            ' @ActTotalQty) are set to the same consumption and the same rounded
                            ' total.
                            SqlPara = SqlCmd.Parameters.Add("@WoNo", Val(lngWONo))
                            SqlPara = SqlCmd.Parameters.Add("@TrimId", Val(dr_Bom.Item("TrimId")))
                            SqlPara = SqlCmd.Parameters.Add("@Cons", Val(dr_Bom.Item("Cons")))
                            SqlPara = SqlCmd.Parameters.Add("@QtyPcs", Val(QtyPcs))
                            SqlPara = SqlCmd.Parameters.Add("@TotalQty", Val(QtyTotPcs))

                            SqlPara = SqlCmd.Parameters.Add("@ActCons", Val(dr_Bom.Item("Cons")))
                            SqlPara = SqlCmd.Parameters.Add("@ActTotalQty", Val(QtyTotPcs))

                            ' Color and ASize are always sent as @GrColor and @GrSize, trimmed,
                            ' even when they were empty and did not filter the quantity sum.
                            SqlPara = SqlCmd.Parameters.Add("@Spno", Val(dr_Bom.Item("Spno")))
                            SqlPara = SqlCmd.Parameters.Add("@GrColor", Trim(dr_Bom.Item("Color")))
                            SqlPara = SqlCmd.Parameters.Add("@GrSize", Trim(dr_Bom.Item("ASize")))
                            SqlPara = SqlCmd.Parameters.Add("@Unit", Trim(dr_Bom.Item("Unit")))
                            SqlPara = SqlCmd.Parameters.Add("@Divide", Val(dr_Bom.Item("Divide")))
                            SqlPara = SqlCmd.Parameters.Add("@InsertId", Val(dr_Bom.Item("InsertId")))
                            IntRetVal = SqlCmd.ExecuteNonQuery()
                        Catch e As SqlException
                            ' Returning here leaves later trim rows unwritten, while rows already
                            ' written remain in the shared transaction for the caller to commit or
                            ' roll back.
                            Return (e.Message)
                        End Try
                    End If

                    dr_Bom = Nothing
                Next
            End If

        Catch SqlExp As SqlException
            Return (SqlExp.Message)
        End Try


    End Function

    ''' <summary>
    ''' Fetches budget data for an order through kBudgetNew, filtered by trimmed style and type
    ''' text, and returns it as XML built by GetXMLDoc. It runs without a transaction, unlike the
    ''' write methods. The connection is released before the XML is built, because only the filled
    ''' DS is needed from then on. On error the connection is released and the exception is
    ''' rethrown, so the caller gets an exception rather than a message string.
    ''' </summary>
    <WebMethod(Description:="Budget Retrieve New")> _
   Public Function BudRetNew(ByVal lngOrderID As Long, ByVal Style As String, ByVal Type As String) As XmlDocument

        Dim SqlCmd As SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet
        Call MakeConnect()

        Try
            SqlCmd = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kBudgetNew"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlPara = SqlCmd.Parameters.Add("@OrderID", Val(lngOrderID))
            SqlPara = SqlCmd.Parameters.Add("@style", Trim(Style))
            SqlPara = SqlCmd.Parameters.Add("@Type", Trim(Type))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)

            Call DisposeConnect()
            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return (xmlDoc)

        Catch ex As Exception
            Call DisposeConnect()
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Saves one budget posted as XML. cnvtToDs turns the XML into a dataset; the header row goes
    ''' through KBudgetSave, then every row of the fabric, trim and process detail tables follows,
    ''' all keyed by the budget number the header yields. All writes share one transaction begun
    ''' here, committed only after every table succeeds and rolled back on any exception. Success
    ''' returns the budget number as text and failure returns the exception message, so both
    ''' outcomes arrive as a string.
    ''' </summary>
    <WebMethod(Description:="Budget Save")> _
  Public Function KBudgetSave(ByVal xmlDoc As System.Xml.XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim SqlPara As New SqlParameter
        Dim DsBudget As DataSet
        Dim IntCol As Integer
        Dim StrTrim As String
        Dim lngBud As Integer
        Dim PrmBudget As New SqlParameter

        'send dataset to the function
        DsBudget = New DataSet
        ' The conversion sits before the Try, so any exception from it reaches the caller directly
        ' instead of coming back as a message.
        DsBudget = cnvtToDs(xmlDoc)
        ' This local variable shadows the class-level sqlTran, so BOMPosting and
        ' WoOrderProcAssign, which use the field, do not run inside this transaction.
        Dim sqlTran As SqlTransaction

        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            ' With no tables at all, nothing is written: the empty transaction is committed and 0,
            ' the default of lngBud, is returned.
            If DsBudget.Tables.Count <> 0 Then
                'updating in tblbudgethdr
                SqlCmd = New SqlCommand
                SqlPara = New SqlParameter
                Dim drBudgetHdr As DataRow
                With SqlCmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "KBudgetSave"
                    .Transaction = sqlTran
                End With
                ' Only the first header row is used. A missing or empty tblBudgetHdr throws, and
                ' the outer Catch rolls back.
                drBudgetHdr = DsBudget.Tables("tblBudgetHdr").Rows(0)
                SqlPara = SqlCmd.Parameters.Add("@OrderID", Val(drBudgetHdr.Item("OrderId")))
                SqlPara = SqlCmd.Parameters.Add("@Cur", Trim(drBudgetHdr.Item("Cur")))
                SqlPara = SqlCmd.Parameters.Add("@ExRate", Val(drBudgetHdr.Item("ExRate")))
                SqlPara = SqlCmd.Parameters.Add("@ArrivedPrice", Val(drBudgetHdr.Item("ArrivedPrice")))
                SqlPara = SqlCmd.Parameters.Add("@BudgetDt", Trim(drBudgetHdr.Item("BudgetDt")))
                SqlPara = SqlCmd.Parameters.Add("@FabricCost", Val(drBudgetHdr.Item("FabricCost")))
                SqlPara = SqlCmd.Parameters.Add("@TrimCost ", Val(drBudgetHdr.Item("TrimCost")))
                SqlPara = SqlCmd.Parameters.Add("@ProcessCost", Val(drBudgetHdr.Item("ProcessCost")))
                SqlPara = SqlCmd.Parameters.Add("@OverHeadPer", Val(drBudgetHdr.Item("OverHeadPer")))
                SqlPara = SqlCmd.Parameters.Add("@OverHead", Val(drBudgetHdr.Item("OverHead")))
                SqlPara = SqlCmd.Parameters.Add("@RejectionPer", Val(drBudgetHdr.Item("RejectionPer")))
                SqlPara = SqlCmd.Parameters.Add("@Rejection", Val(drBudgetHdr.Item("Rejection")))
                SqlPara = SqlCmd.Parameters.Add("@InterestPer", Val(drBudgetHdr.Item("InterestPer")))
                SqlPara = SqlCmd.Parameters.Add("@Interest", Val(drBudgetHdr.Item("Interest")))
                SqlPara = SqlCmd.Parameters.Add("@Freight", Val(drBudgetHdr.Item("Freight")))
                SqlPara = SqlCmd.Parameters.Add("@OthExp", Val(drBudgetHdr.Item("OthExp")))
                SqlPara = SqlCmd.Parameters.Add("@ProfitPer", Val(drBudgetHdr.Item("ProfitPer")))
                SqlPara = SqlCmd.Parameters.Add("@Profit", Val(drBudgetHdr.Item("Profit")))
                SqlPara = SqlCmd.Parameters.Add("@AgentComPer", Val(drBudgetHdr.Item("AgentComPer")))
                SqlPara = SqlCmd.Parameters.Add("@AgentCom", Val(drBudgetHdr.Item("AgentCom")))
                SqlPara = SqlCmd.Parameters.Add("@AdjOper", Trim(drBudgetHdr.Item("AdjOper")))
                SqlPara = SqlCmd.Parameters.Add("@Adjvalue", Trim(drBudgetHdr.Item("AdjValue")))
                SqlPara = SqlCmd.Parameters.Add("@Optype", Trim(drBudgetHdr.Item("Optype")))
                SqlPara = SqlCmd.Parameters.Add("@Remarks", Trim(drBudgetHdr.Item("Remarks")))
                SqlPara = SqlCmd.Parameters.Add("@IPONO", Val(drBudgetHdr.Item("IPONO")))
                SqlPara = SqlCmd.Parameters.Add("@Style", Trim(drBudgetHdr.Item("Style")))
                SqlPara = SqlCmd.Parameters.Add("@Type", Val(drBudgetHdr.Item("Type")))
                ' @BudgetNo is in/out and typed Int: for edits the stored number goes in, and for
                ' new budgets the procedure's number comes back. SqlPara must still refer to this
                ' parameter when its Value is read below, so no other Add may come between.
                SqlPara = SqlCmd.Parameters.Add("@BudgetNo", Val(drBudgetHdr.Item("BudgetNo")))
                SqlPara.Direction = ParameterDirection.InputOutput
                SqlPara.SqlDbType = SqlDbType.Int

                SqlCmd.ExecuteNonQuery()
                ' For Optype New, the number set by the procedure is read back; for any other
                ' Optype, the number sent in is reused. Example: a new budget sent with BudgetNo 0
                ' that comes back as 57 has every detail row below written under 57.
                If Trim(drBudgetHdr.Item("Optype")) = "New" Then
                    lngBud = SqlPara.Value
                Else
                    lngBud = Val(drBudgetHdr.Item("BudgetNo"))
                End If
                drBudgetHdr = Nothing

                ' Each detail table has its own Catch. A missing table is skipped, but a failing
                ' row raises to the outer Catch, which rolls the whole budget back.
                Try
                    ' Each detail row passes its own trimmed OpType, so fabric, trim and process
                    ' rows within one save can carry different operation types.
                    If DsBudget.Tables("tblBFabricDtl") IsNot Nothing AndAlso DsBudget.Tables("tblBFabricDtl").Rows.Count <> 0 Then
                        Dim drBudFabHdr As DataTable
                        drBudFabHdr = DsBudget.Tables("tblBFabricDtl")
                        For IntCol = 0 To drBudFabHdr.Rows.Count - 1
                            SqlCmd = New SqlCommand
                            SqlPara = New SqlParameter
                            With SqlCmd
                                .Connection = SqlCon
                                .CommandText = "kBudgetFabricDtl"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            SqlPara = SqlCmd.Parameters.Add("@BudgetNo", Val(lngBud))
                            SqlPara = SqlCmd.Parameters.Add("@ItemID", Val(drBudFabHdr.Rows(IntCol).Item("ItemID")))
                            SqlPara = SqlCmd.Parameters.Add("@EstQty", Val(drBudFabHdr.Rows(IntCol).Item("Estqty")))
                            SqlPara = SqlCmd.Parameters.Add("@Rate", Val(drBudFabHdr.Rows(IntCol).Item("Rate")))
                            SqlPara = SqlCmd.Parameters.Add("@Amount", Val(drBudFabHdr.Rows(IntCol).Item("Amount")))
                            SqlPara = SqlCmd.Parameters.Add("@SPNO", Val(drBudFabHdr.Rows(IntCol).Item("SPNO")))
                            SqlPara = SqlCmd.Parameters.Add("@SLNO", Val(drBudFabHdr.Rows(IntCol).Item("SLNO")))
                            SqlPara = SqlCmd.Parameters.Add("@OpType", Trim(drBudFabHdr.Rows(IntCol).Item("OpType")))
                            SqlCmd.ExecuteNonQuery()
                        Next 'FabricDtl
                        drBudFabHdr = Nothing
                    End If
                Catch Sqlex As Exception
                    Throw
                End Try

                Try
                    ' Trim rows use the same columns and parameters as fabric rows but go to
                    ' kBudgetTrimDtl.
                    If DsBudget.Tables("tblBTrimDtl") IsNot Nothing AndAlso DsBudget.Tables("tblBTrimDtl").Rows.Count <> 0 Then
                        Dim drBudFabHdr As DataTable
                        drBudFabHdr = DsBudget.Tables("tblBTrimDtl")
                        For IntCol = 0 To drBudFabHdr.Rows.Count - 1
                            SqlCmd = New SqlCommand
                            SqlPara = New SqlParameter
                            With SqlCmd
                                .Connection = SqlCon
                                .CommandText = "kBudgetTrimDtl"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            SqlPara = SqlCmd.Parameters.Add("@BudgetNo", Val(lngBud))
                            SqlPara = SqlCmd.Parameters.Add("@ItemID", Val(drBudFabHdr.Rows(IntCol).Item("ItemID")))
                            SqlPara = SqlCmd.Parameters.Add("@EstQty", Val(drBudFabHdr.Rows(IntCol).Item("Estqty")))
                            SqlPara = SqlCmd.Parameters.Add("@Rate", Val(drBudFabHdr.Rows(IntCol).Item("Rate")))
                            SqlPara = SqlCmd.Parameters.Add("@Amount", Val(drBudFabHdr.Rows(IntCol).Item("Amount")))
                            SqlPara = SqlCmd.Parameters.Add("@SPNO", Val(drBudFabHdr.Rows(IntCol).Item("SPNO")))
                            SqlPara = SqlCmd.Parameters.Add("@SLNO", Val(drBudFabHdr.Rows(IntCol).Item("SLNO")))
                            SqlPara = SqlCmd.Parameters.Add("@OpType", Trim(drBudFabHdr.Rows(IntCol).Item("OpType")))
                            SqlCmd.ExecuteNonQuery()
                        Next 'TrimsDtl
                        drBudFabHdr = Nothing
                    End If
                Catch Sqlexp As Exception
                    Throw
                End Try

                Try
                    ' Process rows carry a process name, a process ID and an amount, in place of
                    ' the item, quantity and rate of the other detail tables.
                    If DsBudget.Tables("tblBProcDtl") IsNot Nothing AndAlso DsBudget.Tables("tblBProcDtl").Rows.Count <> 0 Then
                        Dim drBudFabHdr As DataTable
                        drBudFabHdr = DsBudget.Tables("tblBProcDtl")
                        For IntCol = 0 To drBudFabHdr.Rows.Count - 1
                            SqlCmd = New SqlCommand
                            SqlPara = New SqlParameter
                            With SqlCmd
                                .Connection = SqlCon
                                .CommandText = "kBudgetProcessDtl"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            SqlPara = SqlCmd.Parameters.Add("@BudgetNo", Val(lngBud))
                            SqlPara = SqlCmd.Parameters.Add("@Process", Trim(drBudFabHdr.Rows(IntCol).Item("Process")))
                            SqlPara = SqlCmd.Parameters.Add("@ProcessID", Val(drBudFabHdr.Rows(IntCol).Item("ProcessID")))
                            SqlPara = SqlCmd.Parameters.Add("@Amount", Val(drBudFabHdr.Rows(IntCol).Item("Amount")))
                            SqlPara = SqlCmd.Parameters.Add("@SLNO", Val(drBudFabHdr.Rows(IntCol).Item("SLNO")))
                            SqlPara = SqlCmd.Parameters.Add("@OpType", Trim(drBudFabHdr.Rows(IntCol).Item("OpType")))
                            SqlCmd.ExecuteNonQuery()
                        Next
                        drBudFabHdr = Nothing
                    End If
                Catch sqlTen As Exception
                    Throw
                End Try
            End If

            ' The commit comes only after the header and all three detail tables succeed, so a
            ' budget is never saved with only part of its details.
            sqlTran.Commit()
            Return (lngBud)

        Catch SqlExp As Exception
            ' The null check covers a failure in MakeConnect or BeginTransaction, where no
            ' transaction exists yet to roll back.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            Return (SqlExp.Message)
        Finally
            ' Releases the connection on every path, after a commit and after a rollback alike.
            Call DisposeConnect()
            sqlTran = Nothing
            SqlCmd = Nothing
            SqlPara = Nothing
            DsBudget = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads an existing budget by its number through kBudgetEdit and returns it as XML, with the
    ''' same connection handling and rethrow on error as BudRetNew.
    ''' </summary>
    <WebMethod(Description:="Budget Retrieve Edit")> _
 Public Function BudRetEdit(ByVal lngBudgetNo As Long) As XmlDocument

        Dim SqlCmd As SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet
        Call MakeConnect()

        Try
            SqlCmd = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kBudgetEdit"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlPara = SqlCmd.Parameters.Add("@BudgetNo", Val(lngBudgetNo))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)

            Call DisposeConnect()
            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return (xmlDoc)

        Catch ex As Exception
            Call DisposeConnect()
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Runs rWoProcessAssign for one work order and type on the shared SqlCon and sqlTran without
    ''' catching anything. The caller must therefore have both ready beforehand and must handle any
    ''' exception, including whether to roll back.
    ''' </summary>
    Public Function WoOrderProcAssign(ByVal lngWono As Long, ByVal intType As Short) As String
        Dim SqlCmd As New SqlCommand
        Dim SqlPara As New SqlParameter
        With SqlCmd
            .Connection = SqlCon
            .CommandText = "rWoProcessAssign"
            .CommandType = CommandType.StoredProcedure
            .Transaction = sqlTran
        End With
        SqlPara = SqlCmd.Parameters.Add("@WoNo", Val(lngWono))
        SqlPara = SqlCmd.Parameters.Add("@intType", Val(intType))
        SqlCmd.ExecuteNonQuery()
    End Function

End Class
