Imports System.Web.Services
Imports System.Xml
Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Sample"
    ''' <summary>
    ''' Saves a cut slip in two stages inside one transaction. The header procedure runs first
    ''' because it settles the slip id. One procedure call per fabric row and per assortment row
    ''' follows, each keyed by that id. Exceptions other than SqlException are not handled here:
    ''' they leave the method once the Finally block has run.
    ''' </summary>
    <WebMethod(Description:="SampleCutSlip Save")> _
    Public Function kSampleCutSlipSave(ByVal xmlDoc As XmlDocument, ByVal GetFilePathName As String) As String

        Dim sqlCmd As SqlClient.SqlCommand
        Dim SqlParam As New SqlClient.SqlParameter
        Dim i As Integer
        Dim ua As Integer
        Dim ub, uc As Long
        Dim lngPONo As Integer
        Dim lngPOId As Integer
        Dim SqlParamCoNo As New SqlClient.SqlParameter
        Dim SqlParamCoId As SqlClient.SqlParameter
        ' The named set created here is replaced at once by the set RetDataSet builds from the
        ' XML, so the name given here plays no part.
        Dim DScutslip As New DataSet(" SampleCutSlipMst")
        ' Tables in the returned set are looked up by name below, so the XML must use the same
        ' table names.
        DScutslip = RetDataSet(xmlDoc)
        Try
            ' MakeConnect sits inside the Try, so only a SqlException raised while connecting is
            ' turned into the "~" message.
            Call MakeConnect()
            ' The header and all detail commands enlist in this one transaction through their
            ' Transaction property.
            sqlTran = SqlCon.BeginTransaction
            ' When the XML gives no tables, nothing is saved, yet the empty transaction is still
            ' committed below.
            If DScutslip.Tables.Count <> 0 Then
                sqlCmd = New SqlClient.SqlCommand
                SqlParam = New SqlClient.SqlParameter
                With sqlCmd
                    .Connection = SqlCon
                    .CommandText = "SP_SampleCutSlipHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' Only row 0 is read. If the XML has no table by this name, Tables returns Nothing
                ' and the NullReferenceException on Rows is not caught by this method.
                With DScutslip.Tables("tblSample_CutSlipHdr").Rows(0)
                    ' InputOutput with Int type lets the procedure send back the number and id it
                    ' assigns. The sent values are Val of the XML text, so an empty field goes in
                    ' as 0.
                    SqlParamCoNo = sqlCmd.Parameters.Add("@SCutSlipNo", Val(.Item("SCutSlipNo")))
                    SqlParamCoNo.Direction = ParameterDirection.InputOutput
                    SqlParamCoNo.SqlDbType = SqlDbType.Int
                    SqlParamCoId = sqlCmd.Parameters.Add("@SCutSlipId", Val(.Item("SCutSlipId")))
                    SqlParamCoId.Direction = ParameterDirection.InputOutput
                    SqlParamCoId.SqlDbType = SqlDbType.Int
                    ' The date goes in as the column value itself, without Val or Trim, unlike the
                    ' numeric and text fields around it.
                    SqlParam = sqlCmd.Parameters.Add("@SCutslipDate", .Item("SCutslipDate"))
                    SqlParam = sqlCmd.Parameters.Add("@BuyerId", Val(.Item("BuyerId")))
                    SqlParam = sqlCmd.Parameters.Add("@STypeId", Val(.Item("STypeId")))
                    SqlParam = sqlCmd.Parameters.Add("@StylishId", Val(.Item("StylishId")))
                    SqlParam = sqlCmd.Parameters.Add("@GarmentID", Val(.Item("GarmentID")))
                    SqlParam = sqlCmd.Parameters.Add("@Company_id", Val(.Item("Company_id")))
                    ' CType to String throws on a DBNull column, so every text field named here
                    ' must be present in the header row.
                    SqlParam = sqlCmd.Parameters.Add("@Fiscal_Year", Trim(CType(.Item("Fiscal_Year"), String)))
                    SqlParam = sqlCmd.Parameters.Add("@BoxNo", Trim(CType(.Item("BoxNo"), String)))
                    SqlParam = sqlCmd.Parameters.Add("@OpType", Trim(CType(.Item("OpType"), String)))
                    sqlCmd.ExecuteNonQuery()
                    ' A new slip takes its id and number from the procedure's output parameters,
                    ' which are only filled after ExecuteNonQuery. Any other OpType reuses the id
                    ' and number the caller sent.
                    If Trim(CType(.Item("OpType"), String)) = "New" Then
                        ' Example: OpType "New" sent with SCutSlipId 0; if the procedure writes
                        ' back 57, lngPOId becomes 57 and every detail row below is saved under
                        ' 57.
                        lngPOId = SqlParamCoId.Value
                        lngPONo = SqlParamCoNo.Value
                    Else
                        lngPOId = CType(Val(.Item("SCutSlipId")), Integer)
                        lngPONo = CType(Val(.Item("SCutSlipNo")), Integer)
                    End If
                End With
                ' If the fabric table is absent, Tables returns Nothing and Rows throws
                ' NullReferenceException. The empty Catch turns that into "no fabric lines", and
                ' the save goes on to the assortment table.
                Try
                    If DScutslip.Tables("tblSample_CutSlipFabricDtl").Rows.Count <> 0 Then
                        With DScutslip.Tables("tblSample_CutSlipFabricDtl")
                            For i = 0 To .Rows.Count - 1
                                ' A new command is built for each row, so each row's parameter
                                ' list starts empty; adding the same names to one command again
                                ' would give duplicate parameters.
                                sqlCmd = New SqlClient.SqlCommand
                                SqlParam = New SqlClient.SqlParameter
                                sqlCmd.Connection = SqlCon
                                sqlCmd.CommandText = "SP_SampleCutSlipFabricDtlSave"
                                sqlCmd.CommandType = CommandType.StoredProcedure
                                sqlCmd.Transaction = sqlTran
                                '1
                                SqlParam = sqlCmd.Parameters.Add("@SCutSlipId", Val(CType(lngPOId, Integer)))
                                '2
                                SqlParam = sqlCmd.Parameters.Add("@SFabId", Val(.Rows(i).Item("SFabId")))
                                ' Val keeps only the leading number of the barcode text: "00123"
                                ' becomes 123, "12A4" becomes 12.
                                SqlParam = sqlCmd.Parameters.Add("@Brcode", Val(.Rows(i).Item("Brcode")))
                                SqlParam = sqlCmd.Parameters.Add("@FabricType", Trim(CType(.Rows(i).Item("FabricType"), String)))
                                SqlParam = sqlCmd.Parameters.Add("@FabricQuaility", Trim(CType(.Rows(i).Item("FabricQuaility"), String)))
                                SqlParam = sqlCmd.Parameters.Add("@FabricComposition", Trim(CType(.Rows(i).Item("FabricComposition"), String)))
                                SqlParam = sqlCmd.Parameters.Add("@GSM", Trim(CType(.Rows(i).Item("GSM"), String)))
                                SqlParam = sqlCmd.Parameters.Add("@Width", Trim(CType(.Rows(i).Item("Width"), String)))
                                SqlParam = sqlCmd.Parameters.Add("@Color", Trim(CType(.Rows(i).Item("Color"), String)))
                                SqlParam = sqlCmd.Parameters.Add("@HOD", Trim(CType(.Rows(i).Item("HOD"), String)))
                                ' Each line carries its own OpType, passed through trimmed. One
                                ' save can therefore send different line operations under one
                                ' header.
                                SqlParam = sqlCmd.Parameters.Add("@OpType", Trim(CType(.Rows(i).Item("OpType"), String)))


                                ' A SqlException on any row skips the remaining rows and goes to
                                ' the outer Catch, which rolls back the header and every row
                                ' already sent.
                                sqlCmd.ExecuteNonQuery()
                            Next i
                        End With
                    End If
                Catch ex As NullReferenceException
                End Try
                Try
                    ' The lookup name starts with a capital T. DataTableCollection matches names
                    ' without regard to case when only one table fits, so a table named
                    ' tblSample_CutSlipAssortDtl in the XML is found as well.
                    If DScutslip.Tables("TblSample_CutSlipAssortDtl").Rows.Count <> 0 Then
                        With DScutslip.Tables("TblSample_CutSlipAssortDtl")
                            For i = 0 To .Rows.Count - 1
                                sqlCmd = New SqlClient.SqlCommand
                                SqlParam = New SqlClient.SqlParameter
                                sqlCmd.Connection = SqlCon
                                sqlCmd.CommandText = "SP_SampleCutSlipAssortDtl"
                                sqlCmd.CommandType = CommandType.StoredProcedure
                                sqlCmd.Transaction = sqlTran
                                '1
                                SqlParam = sqlCmd.Parameters.Add("@SCutSlipId", Val(CType(lngPOId, Integer)))
                                '2
                                SqlParam = sqlCmd.Parameters.Add("@SColorID", Val(.Rows(i).Item("SColorID")))
                                SqlParam = sqlCmd.Parameters.Add("@Colour", Trim(CType(.Rows(i).Item("Colour"), String)))
                                ' Qty passes through Val, so a blank quantity is sent as 0 and "12
                                ' pcs" is sent as 12.
                                SqlParam = sqlCmd.Parameters.Add("@Qty", Val(.Rows(i).Item("Qty")))
                                SqlParam = sqlCmd.Parameters.Add("@Size", Trim(CType(.Rows(i).Item("Size"), String)))
                                ' Abarcode stays trimmed text, so leading zeros are kept, unlike
                                ' Brcode in the fabric loop.
                                SqlParam = sqlCmd.Parameters.Add("@Abarcode", Trim(CType(.Rows(i).Item("Abarcode"), String)))
                                SqlParam = sqlCmd.Parameters.Add("@OpType", Trim(CType(.Rows(i).Item("OpType"), String)))

                                sqlCmd.ExecuteNonQuery()
                            Next i
                        End With
                    End If
                Catch ex As NullReferenceException
                End Try
                ' A successful save returns the slip id as text, e.g. 42 gives "42". If the data
                ' set has no tables, no save runs and the return value stays Nothing.
                kSampleCutSlipSave = CStr(lngPOId)
            End If
            ' The header and every detail line are committed together, so a caller never sees a
            ' header without its lines after a SqlException.
            sqlTran.Commit()
        Catch ex As SqlClient.SqlException
            ' Only SqlException rolls back here. The caller knows the save failed by the trailing
            ' "~" on the message, because a good save returns a bare id.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            kSampleCutSlipSave = ex.Message & "~"
        Finally
            ' The Finally block runs on success and on failure. It clears the shared sqlTran so
            ' the next use of this instance starts without it.
            SqlParam = Nothing
            sqlCmd = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Saves a dispatch header and its lines the same way the cut slip save does. The header
    ''' procedure runs first to fix the dispatch id, then one call per line runs in the same
    ''' transaction. The result is the id as text, or the SQL error text with "~" appended.
    ''' </summary>
    <WebMethod(Description:="SampleDispatch Save")> _
    Public Function kSampleDispatchSave(ByVal xmlDoc As XmlDocument, ByVal GetFilePathName As String) As String

        Dim sqlCmd As SqlClient.SqlCommand
        Dim SqlParam As New SqlClient.SqlParameter
        Dim i As Integer
        Dim ua As Integer
        Dim ub, uc As Long
        Dim lngPONo As Integer
        Dim lngPOId As Integer
        Dim SqlParamCoNo As New SqlClient.SqlParameter
        Dim SqlParamCoId As SqlClient.SqlParameter
        ' RetDataSet's result replaces this named set, so the table names in the XML decide what
        ' the lookups below find.
        Dim DScutslip As New DataSet(" SampleDispatchMst")
        DScutslip = RetDataSet(xmlDoc)
        Try
            ' The connection and transaction are opened inside the Try, so a SqlException from
            ' either returns the "~" message.
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If DScutslip.Tables.Count <> 0 Then
                sqlCmd = New SqlClient.SqlCommand
                SqlParam = New SqlClient.SqlParameter
                With sqlCmd
                    .Connection = SqlCon
                    .CommandText = "SP_SampleDispatchHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' Only row 0 of the header table is saved; any further header rows are ignored.
                With DScutslip.Tables("tblSample_DispatchHdr").Rows(0)
                    ' DispatchNo and DispatchId are InputOutput Int parameters, so for a new
                    ' dispatch the procedure can write back the number and id it assigns.
                    SqlParamCoNo = sqlCmd.Parameters.Add("@DispatchNo", Val(.Item("DispatchNo")))
                    SqlParamCoNo.Direction = ParameterDirection.InputOutput
                    SqlParamCoNo.SqlDbType = SqlDbType.Int
                    SqlParamCoId = sqlCmd.Parameters.Add("@DispatchId", Val(.Item("DispatchId")))
                    SqlParamCoId.Direction = ParameterDirection.InputOutput
                    SqlParamCoId.SqlDbType = SqlDbType.Int
                    SqlParam = sqlCmd.Parameters.Add("@DispatchDate", .Item("DispatchDate"))
                    SqlParam = sqlCmd.Parameters.Add("@DispatchToId", Val(.Item("DispatchToId")))
                    ' The dispatch header points back to its cut slip through this id.
                    SqlParam = sqlCmd.Parameters.Add("@SCutSlipId", Val(.Item("SCutSlipId")))
                    SqlParam = sqlCmd.Parameters.Add("@BuyerId", Val(.Item("BuyerId")))
                    SqlParam = sqlCmd.Parameters.Add("@Buyer", Trim(CType(.Item("Buyer"), String)))
                    SqlParam = sqlCmd.Parameters.Add("@STypeId", Val(.Item("STypeId")))
                    SqlParam = sqlCmd.Parameters.Add("@SampleType", Trim(CType(.Item("SampleType"), String)))
                    SqlParam = sqlCmd.Parameters.Add("@SeasonId", Val(.Item("SeasonId")))
                    SqlParam = sqlCmd.Parameters.Add("@Season", Trim(CType(.Item("Season"), String)))
                    SqlParam = sqlCmd.Parameters.Add("@StyleId", Val(.Item("StyleId")))
                    SqlParam = sqlCmd.Parameters.Add("@Style", Trim(CType(.Item("Style"), String)))
                    SqlParam = sqlCmd.Parameters.Add("@GarmentId", Val(.Item("GarmentId")))
                    SqlParam = sqlCmd.Parameters.Add("@GarmentDescription", Trim(CType(.Item("GarmentDescription"), String)))
                    SqlParam = sqlCmd.Parameters.Add("@Company_id", Val(.Item("Company_id")))
                    SqlParam = sqlCmd.Parameters.Add("@Fiscal_Year", Trim(CType(.Item("Fiscal_Year"), String)))
                    SqlParam = sqlCmd.Parameters.Add("@OpType", Trim(CType(.Item("OpType"), String)))
                    sqlCmd.ExecuteNonQuery()
                    ' For "New" the ids written back by the procedure are used. Otherwise the ids
                    ' sent in the XML are used, e.g. an edit sent with DispatchId 31 keeps 31 for
                    ' every line.
                    If Trim(CType(.Item("OpType"), String)) = "New" Then
                        lngPOId = SqlParamCoId.Value
                        lngPONo = SqlParamCoNo.Value
                    Else
                        lngPOId = CType(Val(.Item("DispatchId")), Integer)
                        lngPONo = CType(Val(.Item("DispatchNo")), Integer)
                    End If
                End With
                ' If tblSample_DispatchDtl is missing, the NullReferenceException is swallowed
                ' here, and the header is still committed with no lines.
                Try
                    If DScutslip.Tables("tblSample_DispatchDtl").Rows.Count <> 0 Then
                        With DScutslip.Tables("tblSample_DispatchDtl")
                            For i = 0 To .Rows.Count - 1
                                sqlCmd = New SqlClient.SqlCommand
                                SqlParam = New SqlClient.SqlParameter
                                sqlCmd.Connection = SqlCon
                                sqlCmd.CommandText = "SP_SampleDispatchDtlSave"
                                sqlCmd.CommandType = CommandType.StoredProcedure
                                sqlCmd.Transaction = sqlTran
                                '1
                                SqlParam = sqlCmd.Parameters.Add("@DispatchId", Val(CType(lngPOId, Integer)))
                                '2
                                SqlParam = sqlCmd.Parameters.Add("@SAssortDtlId", Val(.Rows(i).Item("SAssortDtlId")))
                                ' Val reads the barcode as a number, so leading zeros are dropped
                                ' ("00123" sends 123). Abarcode in the cut slip path is sent as
                                ' trimmed text instead.
                                SqlParam = sqlCmd.Parameters.Add("@GBarCode", Val(.Rows(i).Item("GBarCode")))
                                SqlParam = sqlCmd.Parameters.Add("@Colour", Trim(CType(.Rows(i).Item("Colour"), String)))
                                SqlParam = sqlCmd.Parameters.Add("@Size", Trim(CType(.Rows(i).Item("Size"), String)))
                                ' TotalQty, BalanceQty and IssueQty are sent after Val, with no
                                ' check between them here; a blank value becomes 0.
                                SqlParam = sqlCmd.Parameters.Add("@TotalQty", Val(.Rows(i).Item("TotalQty")))
                                SqlParam = sqlCmd.Parameters.Add("@BalanceQty", Val(.Rows(i).Item("BalanceQty")))
                                SqlParam = sqlCmd.Parameters.Add("@IssueQty", Val(.Rows(i).Item("IssueQty")))
                                SqlParam = sqlCmd.Parameters.Add("@OpType", Trim(CType(.Rows(i).Item("OpType"), String)))
                                ' A SqlException on any line rolls back the header and all earlier
                                ' lines together.
                                sqlCmd.ExecuteNonQuery()
                            Next i
                        End With
                    End If
                Catch ex As NullReferenceException
                End Try
                kSampleDispatchSave = CStr(lngPOId)
            End If
            ' Commit also runs when the XML had no tables, in which case the method returns
            ' Nothing.
            sqlTran.Commit()
        Catch ex As SqlClient.SqlException
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            ' The trailing "~" separates this error text from a bare numeric id.
            kSampleDispatchSave = ex.Message & "~"
        Finally
            SqlParam = Nothing
            sqlCmd = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function


    ''' <summary>
    ''' The returned XML holds the tables tblHeader, tblAssortSize, tblSampleAssort,
    ''' tblSampleFabricDtls, tblSampleTrims, tblSampleProdProcess and tblSampApp. Any exception
    ''' makes the method return Nothing.
    ''' </summary>
    <WebMethod(Description:="Sample Details To Get")> _
    Public Function SampleRet(ByVal lngSampNo As Integer) As XmlDocument
        Dim sqlCmd As SqlClient.SqlCommand
        Dim SqlParam As New SqlClient.SqlParameter
        Dim ub, uc As Long
        Dim strSQL As String
        ' DS is a shared field and is replaced on each call so earlier results are not carried
        ' over.
        DS = New DataSet
        ' MakeConnect is outside the Try, so a failure to connect reaches the caller instead of
        ' yielding Nothing.
        Call MakeConnect()
        
        Try

            '***************************header Details**************************************
            strSQL = "Select Convert(Varchar(10),S.SampDate,103) as SampDt,S.BuyerID,S.GarmentId,G.Garment,S.CountryID,Co.Country," & _
                     "S.CompId,C.Company,S.Quantity,S.Instructions,S.PatternType,B.Buyer,C.CompanyID, Purpose,FabricWash,GMtWash,DelReqDate,MFinished," & _
                     "JobNo,JobDAte,JToBeCompDate,JRevived,JStorage,JCompDate,  JRemarks,UserId,Style,WashDesc,EnqNo,OrderId,S.Type,SBoth,Others,Quantity,OrderNo,IpoNo," & _
                     "ORderDT,SampleType,GarmentType,FabType,GSM,Wgt, " & _
                     " AppDt,Approved,ArtNo,Reference,JobTime,JobStartDate, Status,AppPerson,AppRemarks,convert(varchar(10),ReqTime,108) as ReqTime," & _
                     "isnull(I.Buyer,'') as Importer,isnull(I.BuyerID,0) as ImporterID " & _
                     " from tblSampleHdr S,tblGarmentMst G,tblCountryMst Co,tblCompanyMSt C,tblBuyerMst B,tblBuyerMst I " & _
                     " Where G.GarmentID = S.GarmentID And S.CountryID = Co.CountryID" & _
                     " And S.CompID = C.CompanyID And B.BuyerId=S.BuyerId And I.BuyerID=*S.ImporterID and SampNo=" & Val(lngSampNo)

            SqlDataAdap = New SqlClient.SqlDataAdapter(strSQL, SqlCon)
            ' Filling with a table name creates that named table in DS, and GetXMLDoc later turns
            ' those tables into the XML.
            SqlDataAdap.Fill(DS, "tblHeader")

            '***************************Colour Details based on Sample Dtls Details*********************************

            strSQL = " Select Distinct Asize,SizeSlno from tblSampleAssort Where SampNo=" & Val(lngSampNo) & " Order by SizeSlno"

            SqlDataAdap = New SqlClient.SqlDataAdapter(strSQL, SqlCon)
            SqlDataAdap.Fill(DS, "tblAssortSize")


            ' lngSampNo is an Integer, so the text holds only digits, e.g. 105 gives "SampNo =
            ' 105".
            strSQL = " Select Colour, ASize, SizeSlNo, ColorSlNO, OrdQty from tblSampleAssort Where SampNo = " & lngSampNo & " Order BY ColorSlNo , SizeSlNo "

            SqlDataAdap = New SqlClient.SqlDataAdapter(strSQL, SqlCon)
            SqlDataAdap.Fill(DS, "tblSampleAssort")


            '*****************************************************fabric Details***************************

            strSQL = " Select T.ItemType,T.TypeID,C.ContentID,C.Content,S.FabID,F.WeavenID,W.ItemType as Weaven,F.ItemCode, Counts,Ct.CountId,Cons, Qty," & _
                     " Allow, TotCons, S.Color,F.Rate,F.Width ,(F.OpStock + F.STockQty) as Stock,S.Unit" & _
                     " from tblSampleFabricDtl S,tblFabricMst F,tblTypeMst T,tblContentMst C,tblCountMst Ct,tblTypeMst W " & _
                     " Where F.FabID = S.FabID And F.TypeID = T.TypeID And" & _
                     " C.ContentID =F.contentID And W.TypeID=F.WeavenID  And CT.CountID=F.CountID And SampNo= " & Val(lngSampNo) & " Order by SLNO"

            SqlDataAdap = New SqlClient.SqlDataAdapter(strSQL, SqlCon)
            SqlDataAdap.Fill(DS, "tblSampleFabricDtls")


            '-----------TRIMS GRID-----------

            strSQL = " Select T.TrimID,T.ItemDesc,T.TypeID,Ty.ItemType,T.ContentID,C.Content, " & _
                     " T.ItemCode,T.ITColor,T.ITColor,T.ITSize,T.ITStyle,Qty,Cons,Price,TotCons ,(T.OpStock + T.STockQty) as Stock,S.Unit" & _
                     " from tblSampleTrims S,tblTrimMst T,tblTypeMst Ty,tblContentMst C  Where Ty.TypeID=T.TypeID And C.ContentID=T.ContentID And S.TrimID=T.TrimID And SampNo=" & Val(lngSampNo) & " Order by Tslno "

            SqlDataAdap = New SqlClient.SqlDataAdapter(strSQL, SqlCon)
            SqlDataAdap.Fill(DS, "tblSampleTrims")

            '*******************************Product Process Details****************************
            strSQL = "Select P.ProdProcessId,ProdName from tblProdProcessMst P,tblSampleProdDtl S Where P.ProdProcessId=S.ProdProcessID And S.SampNo=" & Val(lngSampNo) & " Order by S.SLNO"

            SqlDataAdap = New SqlClient.SqlDataAdapter(strSQL, SqlCon)
            SqlDataAdap.Fill(DS, "tblSampleProdProcess")
            '*******************************Approval  Details****************************
            strSQL = "Select AppDesc,ExpDt from tblSampApp Where SampNo = " & Val(lngSampNo) & " Order by SLNO"

            SqlDataAdap = New SqlClient.SqlDataAdapter(strSQL, SqlCon)
            SqlDataAdap.Fill(DS, "tblSampApp")
            ' The connection is released before the XML is built, since every table is already
            ' filled.
            Call DisposeConnect()
            SampleRet = New XmlDocument
            ' The XmlDocument created on the line before is replaced by the one GetXMLDoc builds
            ' from DS.
            SampleRet = GetXMLDoc(DS)
            Return SampleRet

        Catch ex As Exception
            ' The DisposeConnect above is skipped when a query fails, so the connection is
            ' released here on the error path.
            Call DisposeConnect()
          
        End Try
    End Function
#End Region
End Class
