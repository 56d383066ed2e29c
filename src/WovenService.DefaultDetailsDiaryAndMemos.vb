Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Diagnostics
Imports System.Web.Mail
Imports System.Configuration


Partial Public Class WovenService
    Inherits System.Web.Services.WebService


    <WebMethod(Description:="General Diary Save ")> _
          Public Function MDiarySave(ByVal XmlDoc As XmlDocument) As String
        Dim srtReturnCode As String
        Dim mcmd As New SqlCommand
        Dim mParam As SqlParameter
        Dim mIntCount As Integer
        Dim mDS As New DataSet
        mDS = RetDataSet(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With mcmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "MsaveDiary"
                .Transaction = sqlTran
            End With
            With mDS.Tables(0)
                For mIntCount = 0 To .Rows.Count - 1
                    mParam = New SqlParameter
                    mParam = mcmd.Parameters.Add("@DDt", Trim(.Rows(mIntCount)("DDt")))
                    mParam = mcmd.Parameters.Add("@DTime", Trim(.Rows(mIntCount)("DTime")))
                    mParam = mcmd.Parameters.Add("@Category", Trim(.Rows(mIntCount)("Category")))
                    mParam = mcmd.Parameters.Add("@EvEnts", Trim(.Rows(mIntCount)("EvEnts")))
                    mParam = mcmd.Parameters.Add("@DID", Trim(.Rows(mIntCount)("DID")))
                    mParam = mcmd.Parameters.Add("@SecId", Trim(.Rows(mIntCount)("SecId")))
                    mParam = mcmd.Parameters.Add("@mode", Trim(.Rows(mIntCount)("mode")))
                    mcmd.ExecuteNonQuery()
                    mcmd.Parameters.Clear()
                Next
            End With
            sqlTran.Commit()
        Catch SqlExcep As SqlException
            sqlTran.Rollback()
            Return (SqlExcep.Message)
        Finally
            DisposeConnect()
            mcmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Approves one purchase order by sending only the first tblFabApp row to kFabAppSave. No
    ''' transaction is used. On success the caller gets Nothing, and on an SqlException it gets the
    ''' SQL message.
    ''' </summary>
    <WebMethod(Description:="Fabric PO Approval")> _
                       Public Function FabAppSave(ByVal xmlDoc As XmlDocument) As String
        Dim cmd As SqlCommand
        Dim param As New SqlParameter
        Dim ds As New DataSet
        Dim dr As DataRow

        Dim lngRetValue As Long
        ds = RetDataSet(xmlDoc)
        MakeConnect()
        Try
            ' A dataset with no tables skips the call. A missing tblFabApp table or an empty one
            ' raises an exception at Rows(0) that is not caught here, though Finally still
            ' disposes the connection.
            If ds.Tables.Count <> 0 Then
                cmd = New SqlCommand
                param = New SqlParameter
                With cmd
                    .Connection = SqlCon
                    .CommandText = "kFabAppSave"
                    .CommandType = CommandType.StoredProcedure
                End With
                dr = ds.Tables("tblFabApp").Rows(0)
                ' Val reads the leading number of the text, so "1024" becomes 1024, and an empty
                ' or non-numeric PONo becomes 0.
                param = cmd.Parameters.Add("@PONo", Val(dr("PONo")))
                param = cmd.Parameters.Add("@Approved", Trim(dr("Approved")))
                param = cmd.Parameters.Add("@AppDt", Trim(dr("AppDt")))
                param = cmd.Parameters.Add("@AppUserID", Val(dr("AppUserID")))
                param = cmd.Parameters.Add("@Type", Trim(dr("Type")))
                cmd.ExecuteNonQuery()
                dr = Nothing
            End If
        Catch SqlExcep As SqlException
            Return (SqlExcep.Message)
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Returns the StaticIP_Mail application setting. A missing key makes AppSettings return
    ''' Nothing, so ToString throws and the caller receives the exception message instead of a URL.
    ''' The two results can only be told apart by their content.
    ''' </summary>
    <WebMethod(Description:="URL")> _
                              Public Function GetURL() As String
        Try
            Dim strUrlName As String = ConfigurationSettings.AppSettings("StaticIP_Mail").ToString
            Return strUrlName
        Catch ex As Exception
            Return ex.Message.ToString
        End Try

    End Function
    ''' <summary>
    ''' Works like GetURL, but reads the StaticIP_MailOutside setting and returns errors as text in
    ''' the same way.
    ''' </summary>
    <WebMethod(Description:="URL")> _
                                  Public Function GetURLOutSide() As String
        Try
            Dim strUrlName As String = ConfigurationSettings.AppSettings("StaticIP_MailOutside").ToString
            Return strUrlName
        Catch ex As Exception
            Return ex.Message.ToString
        End Try

    End Function
    ''' <summary>
    ''' Sends the close flag for one purchase order to kFabCLoseSave. It reads the same tblFabApp
    ''' table name as FabAppSave, with POCLOSE in place of the approval columns.
    ''' </summary>
    <WebMethod(Description:="Fabric PO CLose")> _
Public Function FabCLoseSave(ByVal xmlDoc As XmlDocument) As String
        Dim cmd As SqlCommand
        Dim param As New SqlParameter
        Dim ds As New DataSet
        Dim dr As DataRow

        Dim lngRetValue As Long
        ds = RetDataSet(xmlDoc)
        MakeConnect()
        Try
            If ds.Tables.Count <> 0 Then
                cmd = New SqlCommand
                param = New SqlParameter
                With cmd
                    .Connection = SqlCon
                    .CommandText = "kFabCLoseSave"
                    .CommandType = CommandType.StoredProcedure
                End With
                dr = ds.Tables("tblFabApp").Rows(0)
                param = cmd.Parameters.Add("@PONo", Val(dr("PONo")))
                param = cmd.Parameters.Add("@POCLOSe", Trim(dr("POCLOSE")))
                param = cmd.Parameters.Add("@Type", Trim(dr("Type")))
                cmd.ExecuteNonQuery()
                dr = Nothing
            End If
        Catch SqlExcep As SqlException
            Return (SqlExcep.Message)
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Saves the first tblJobCompMst row through kJobCompSave with no transaction, returning
    ''' Nothing on success or the SQL message on an SqlException.
    ''' </summary>
    <WebMethod(Description:="Job Save")> _
                      Public Function JobCompSave(ByVal xmlDoc As XmlDocument, ByVal StrFilePathName As String) As String
        Dim cmd As SqlCommand
        Dim param As New SqlParameter
        Dim ds As New DataSet
        Dim dr As DataRow
        Dim lngRetValue As Long
        ds = RetDataSet(xmlDoc)
        MakeConnect()
        Try
            If ds.Tables.Count <> 0 Then
                cmd = New SqlCommand
                param = New SqlParameter
                With cmd
                    .Connection = SqlCon
                    .CommandText = "kJobCompSave"
                    .CommandType = CommandType.StoredProcedure
                End With
                ' SampNo goes through Val and is sent as a number. The dates are sent as trimmed
                ' text, so their format is whatever the client put in the XML.
                dr = ds.Tables("tblJobCompMst").Rows(0)
                param = cmd.Parameters.Add("@SampNo", Val(dr("SampNo")))
                param = cmd.Parameters.Add("@JobStartDate", Trim(dr("JobStartDate")))
                param = cmd.Parameters.Add("@Status", Trim(dr("Status")))
                param = cmd.Parameters.Add("@JCompDate", Trim(dr("JCompDate")))
                param = cmd.Parameters.Add("@JStorage", Trim(dr("JStorage")))
                param = cmd.Parameters.Add("@JRemarks", Trim(dr("JRemarks")))
                param = cmd.Parameters.Add("@OpType", Trim(dr("OpType")))
                cmd.ExecuteNonQuery()
                dr = Nothing
            End If
        Catch SqlExcep As SqlException
            Return (SqlExcep.Message)
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Inserts or updates one memo from the first tblMst row and returns the two memo numbers
    ''' joined by "~", for example "12~345". The caller splits the result on "~".
    ''' </summary>
    <WebMethod(Description:="Memo Save Additional Save")> _
                      Public Function kMemoSave(ByVal XmlDoc As XmlDocument) As String
        Dim cmd As SqlCommand
        Dim param As New SqlParameter
        Dim lngRetValue As Long
        Dim mStr As String
        Dim ds As New DataSet("MMSt")
        Dim dr As DataRow
        Dim mintMemano As Integer
        Dim mstrMemNo As String
        Dim mtmpParam As SqlParameter
        Dim mtmpParam2 As SqlParameter
        Dim strMemNo As String
        ds = RetDataSet(XmlDoc)
        MakeConnect()
        Try
            If ds.Tables.Count <> 0 Then
                cmd = New SqlCommand
                param = New SqlParameter
                With cmd
                    .Connection = SqlCon
                    .CommandText = "kMemoSave"
                    .CommandType = CommandType.StoredProcedure
                End With
                dr = ds.Tables("tblMst").Rows(0)
                ' MemANo and MemNo are InputOutput so that, for a new memo, kMemoSave can write
                ' the numbers it assigns back into these same parameters.
                mtmpParam = cmd.Parameters.Add("@MemANo", Val(dr("MemANo")))
                mtmpParam.Direction = ParameterDirection.InputOutput
                ' The type is set to Int after Add, because Add inferred it from the Double that
                ' Val returned.
                mtmpParam.SqlDbType = SqlDbType.Int
                mtmpParam2 = cmd.Parameters.Add("@MemNo", Val(dr("MemNo")))
                mtmpParam2.Direction = ParameterDirection.InputOutput
                mtmpParam2.SqlDbType = SqlDbType.Int
                param = cmd.Parameters.Add("@MemDt", Trim(dr("MemDt")))
                param = cmd.Parameters.Add("@FromID", Val(dr("FromId")))
                param = cmd.Parameters.Add("@ToID", Val(dr("ToID")))
                param = cmd.Parameters.Add("@FromSec", Trim(dr("FromSec")))
                param = cmd.Parameters.Add("@ToSec", Trim(dr("ToSec")))
                param = cmd.Parameters.Add("@Message", Trim(dr("Message")))
                param = cmd.Parameters.Add("@Reference", Trim(dr("Reference")))
                param = cmd.Parameters.Add("@Detail", dr("detail"))
                param = cmd.Parameters.Add("@CompanyId", Val(dr("companyId")))
                param = cmd.Parameters.Add("@OpType", (Trim(dr("OpType"))))
                cmd.ExecuteNonQuery()
                ' The output values are read only after ExecuteNonQuery completes. For "New" they
                ' come from the procedure. For any other OpType the numbers sent in are echoed
                ' back, so MemANo "7" and MemNo "0045" give "7~45", because Val drops the leading
                ' zeros.
                If Trim(dr("OpType")) = "New" Then
                    mintMemano = mtmpParam.Value
                    mstrMemNo = mtmpParam2.Value
                Else
                    mintMemano = Val(dr("MemANo"))
                    mstrMemNo = Val(dr("MemNo"))

                End If
                dr = Nothing

                strMemNo = mintMemano.ToString & "~" & mstrMemNo.ToString
                mStr = strMemNo
            End If
            ' If the XML held no tables, mStr is never set, so the method returns Nothing.
            DisposeConnect()
        Catch SqlExcep As SqlException
            ' The trailing "~" keeps the caller's split working, giving the message and an empty
            ' second part.
            mStr = SqlExcep.Message & "~"
            DisposeConnect()
        End Try
        Return (mStr)

    End Function


    ''' <summary>
    ''' Returns the rows produced by tDefaultDtlRet for one garment as XML. The dataset is named
    ''' "Default", which becomes the root element. Result sets filled without names get the
    ''' adapter's default names Table, Table1 and so on.
    ''' </summary>
    <WebMethod()> _
            Public Function tDefaultDtlRet(ByVal GarmentId As Integer) As XmlDocument
        Dim ds As New DataSet("Default")
        Dim da As New SqlDataAdapter
        Dim param As New SqlParameter
        Dim cmd As New SqlCommand

        Try
            MakeConnect()
            With cmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = "tDefaultDtlRet"
                .Connection = SqlCon
            End With

            param = cmd.Parameters.Add("@GarmentId", GarmentId)

            da.SelectCommand = cmd
            da.Fill(ds)

            Dim xmlDoc As New XmlDocument
            ' GetXml writes the data without a schema, so the returned document holds values only.
            xmlDoc.LoadXml(ds.GetXml)

            Return xmlDoc
        Catch ex As Exception
            Throw ex
        Finally
            DisposeConnect()
        End Try

    End Function
    ''' <summary>
    ''' Saves every tblProdProcess row through rProdProcessMstSave, building a new command for each
    ''' row. No transaction is used, so each row stands on its own: a failure on a later row leaves
    ''' the earlier rows saved.
    ''' </summary>
    <WebMethod(Description:="Production Process Save")> _
        Public Function ProdProcessSave(ByVal xmlDoc As XmlDocument) As String
        Dim mCmd As SqlCommand
        Dim mParam As New SqlParameter
        Dim mintCount As Integer
        Dim mlngSampleId As Long
        Dim mDS As New DataSet
        Dim mDr As DataRow
        Dim lngRetValue As Long
        mDS = RetDataSet(xmlDoc)
        MakeConnect()
        Try
            With mDS.Tables("tblProdProcess")
                For mintCount = 0 To .Rows.Count - 1
                    mCmd = New SqlCommand
                    mParam = New SqlParameter
                    With mCmd
                        .Connection = SqlCon
                        .CommandText = "rProdProcessMstSave"
                        .CommandType = CommandType.StoredProcedure
                    End With

                    mParam = mCmd.Parameters.Add("@ProdProcessId", Val(.Rows(mintCount)("ProdProcessID")))
                    mParam = mCmd.Parameters.Add("@ProdName", Trim(.Rows(mintCount)("ProdName")))
                    mParam = mCmd.Parameters.Add("@ProdCode", Trim(.Rows(mintCount)("ProdCode")))
                    mParam = mCmd.Parameters.Add("@ProdPurchase", Trim(.Rows(mintCount)("ProdPurchase")))
                    mParam = mCmd.Parameters.Add("@Type", Trim(.Rows(mintCount)("Type")))
                    mParam = mCmd.Parameters.Add("@LeadDays", Trim(.Rows(mintCount)("LeadDays")))
                    mParam = mCmd.Parameters.Add("@Slno", Trim(.Rows(mintCount)("Slno")))
                    mParam = mCmd.Parameters.Add("@DepdProcessid", Trim(.Rows(mintCount)("DepdProcessid")))
                    mParam = mCmd.Parameters.Add("@Defal", Trim(.Rows(mintCount)("Defal")))
                    mParam = mCmd.Parameters.Add("@PaidByQuasanix", Trim(.Rows(mintCount)("PaidByQuasanix")))
                    mParam = mCmd.Parameters.Add("@Active", Trim(.Rows(mintCount)("Active")))
                    ' LeadDays, Slno and the other numeric-looking columns are sent as trimmed
                    ' text. Only ProdProcessId goes through Val.
                    mCmd.ExecuteNonQuery()
                Next
            End With
            ' The connection is disposed on the success path and in the SqlException handler. On
            ' success the method returns Nothing.
            DisposeConnect()
        Catch SqlExcep As SqlException
            DisposeConnect()
            Return (SqlExcep.Message)
        End Try
    End Function
    <WebMethod(Description:="To Get Color, Size, Process")> _
        Private Function GetOrderDet(ByVal lngOrderId As Long) As XmlDocument
        Dim xmlDocReturn As XmlDocument
    End Function
    ''' <summary>
    ''' Writes each tblDefaultDtl row through tDefaultDtl and returns "1" when every row succeeds.
    ''' Any exception stops at the failing row and returns its message. Rows that already ran stay
    ''' saved, because there is no transaction.
    ''' </summary>
    <WebMethod()> _
      Public Function tDefaultDetail(ByVal xmlDoc As XmlDocument) As String
        Dim ds As New DataSet("Default")
        Dim dt As New DataTable("tblDefaultDtl")
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim ctr As Int16
        Dim strRetValue As String
        Dim param As New SqlParameter
        Try
            MakeConnect()
            With cmd
                .CommandText = "tDefaultDtl"
                .CommandType = CommandType.StoredProcedure
                .Connection = SqlCon
            End With
            ' The XML is turned into a dataset through cnvtToDs here, where the other savers in
            ' this class use RetDataSet.
            ds = cnvtToDs(xmlDoc)
            With ds.Tables("tblDefaultDtl")
                For ctr = 0 To .Rows.Count - 1
                    param = cmd.Parameters.Add("@GarmentId", Val(.Rows(ctr)("GarmentId")))
                    param = cmd.Parameters.Add("@ItemId", Val(.Rows(ctr)("ItemId")))
                    param = cmd.Parameters.Add("@Type", Trim(.Rows(ctr)("Type")))
                    param = cmd.Parameters.Add("@SlNo", Val(.Rows(ctr)("SlNo")))
                    param = cmd.Parameters.Add("@OpType", Trim(.Rows(ctr)("Optype")))
                    cmd.ExecuteNonQuery()
                    ' Clearing the parameters lets the one command be reused for the next row
                    ' under the same parameter names.
                    cmd.Parameters.Clear()
                Next
            End With
        Catch ex As Exception
            Return ex.Message
        Finally
            DisposeConnect()
        End Try
        Return "1"
    End Function
    ''' <summary>
    ''' Deletes the default details of one garment through tDefaultDelete. On success the caller
    ''' gets the affected-row count as text, for example "4". ExecuteNonQuery gives -1 if the
    ''' procedure turns row counts off. On failure the exception message is returned.
    ''' </summary>
    <WebMethod()> _
        Public Function tDefaultDelete(ByVal GarmentId As Integer) As String
        Dim ds As New DataSet("Default")
        Dim cmd As New SqlCommand
        Dim param As New SqlParameter
        Dim strReturnValue As String
        Try
            MakeConnect()
            With cmd
                .Connection = SqlCon
                .CommandText = "tDefaultDelete"
                .CommandType = CommandType.StoredProcedure
            End With

            param = cmd.Parameters.Add("@GarmentId", Val(GarmentId))

            strReturnValue = cmd.ExecuteNonQuery()
        Catch ex As Exception
            strReturnValue = ex.Message
        Finally
            DisposeConnect()
        End Try
        Return strReturnValue
    End Function
    ''' <summary>
    ''' Loads the four kinds of default detail rows for one garment, each into its own named table,
    ''' and returns them together as one XML document.
    ''' </summary>
    <WebMethod(Description:="Sample Details To Get")> _
    Public Function DefaultRet(ByVal lngGarmentNo As Integer) As XmlDocument

        Dim mcmd As SqlCommand
        Dim mParam As New SqlParameter
        Dim mstrCommand As String
        Dim xmlDoc As XmlDocument
        Dim xmlNode As XmlNode
        ' DS and SqlDataAdap are class-level members rather than locals, and they are replaced on
        ' each call.
        DS = New DataSet
        MakeConnect()
        Try
            ' Fabric rows (D.Type 'F') are joined to FabricMst, with ItemId returned as fabId. The
            ' garment id is placed in the SQL text through Val, so 42 becomes GarmentID=42.
            mstrCommand = " Select ItemType,TypeID,Content,ContentId,WeavenType as Weaven,WeavenId,ItemCode,ItemId as fabId,Color,Counts,CountID,GSM,D.Type as Type,D.SLNO as SLNO from " & _
                            " tblDefaultDTl D,FabricMst F where GarmentID=" & Val(lngGarmentNo) & " And F.FabID=D.ItemID And D.Type='F' Order by D.Slno "
            SqlDataAdap = New SqlDataAdapter(mstrCommand, SqlCon)
            SqlDataAdap.Fill(DS, "tblSampleFabricDetails")
            ' Yarn rows (Type 'Y') are joined through tblYarnMst to its type, content and count
            ' tables. These are inner joins, so a yarn with no match in any of them is left out.
            mstrCommand = " Select T.ItemType,T.TypeID,C.Content,C.ContentId,CT.Counts,Y.YarnName,Ct.CountID,ItemCode,YarnID,Y.Color as Color,D.Type as Type,D.SLNO as SLNO from tblDefaultDTl D,tblYarnMst Y,tblTypeMst T,tblContentMSt C,tblCountMst CT  where GarmentID=" & Val(lngGarmentNo) & " And Y.YarnID=D.ItemID And " & _
                            " D.Type='Y' And C.ContentID=Y.ContentID And Y.TypeID=T.TypeID And Ct.CountID=Y.CountID  Order by D.Slno "
            SqlDataAdap = New SqlDataAdapter(mstrCommand, SqlCon)
            SqlDataAdap.Fill(DS, "tblSampleYarnDtls")
            ' Trim rows (Type 'T') come from QryTrimMSt and are matched on TrimID.
            mstrCommand = " Select ItemType,TypeId,Content,ContentID,ItemCode,TrimID,ItemDesc,ITColor,ItSize,ItStyle,D.Type as Type,D.SLNO as SLNO from QryTrimMSt Q,TblDefaultDtl D Where D.GarmentId=" & Val(lngGarmentNo) & " And D.Type='T' And Q.TrimID=D.ItemID Order by D.Slno"
            SqlDataAdap = New SqlDataAdapter(mstrCommand, SqlCon)
            SqlDataAdap.Fill(DS, "tblSampleTrims")
            ' Process rows (Type 'P') bring back every column of both joined tables.
            mstrCommand = " Select * from tblDefaultDtl D,tblProdProcessMst P where D.GarmentId=" & Val(lngGarmentNo) & " And P.ProdProcessId =D.ItemID And D.Type='P' Order by D.SLNO"
            SqlDataAdap = New SqlDataAdapter(mstrCommand, SqlCon)
            SqlDataAdap.Fill(DS, "tblProcess")
            ' All four tables are already in DS at this point, so the connection is closed before
            ' the XML conversion.
            DisposeConnect()
            xmlDoc = New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return (xmlDoc)
        Catch e As Exception
            ' The connection is closed first, then the original exception is rethrown so the
            ' caller sees the failure.
            DisposeConnect()
            Throw
        End Try
        Return xmlDoc
    End Function
End Class
