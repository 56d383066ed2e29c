' Two web methods of the WovenService class read sample data from SQL Server by sample number.
' SampleTranRet runs a series of SELECT statements and fills named tables of the shared DS DataSet
' through SqlDataAdap over SqlCon. It then turns the filled set into an XmlDocument with
' GetXMLDoc. SamplingPhotoRetrive runs the SH_PictureRet stored procedure and returns the DataSet
' itself. Each method assigns a new DataSet to DS and calls MakeConnect before any query. Each
' calls DisposeConnect in Finally, so the connection is released on success and on failure.
Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.Xml
Partial Public Class WovenService
    Inherits System.Web.Services.WebService



    ''' <summary>
    ''' Returns the header, assortment, fabric, trim, process, approval and importer rows for one
    ''' sample as a single XML document. Each result goes into its own named DataTable, so the rows
    ''' are grouped under those table names.
    ''' </summary>
    <WebMethod(Description:="Sample Details To Get")> _
      Public Function SampleTranRet(ByVal lngSampNo As Integer) As XmlDocument
        Dim sqlcommand As SQLClient.SqlCommand
        Dim sqlparam As New SqlParameter
        ' A new DataSet is created on each call, so tables filled by an earlier call are not mixed
        ' into this result.
        DS = New DataSet
        Dim strSql As String
        ' SqlCon must be opened here, before the adapters below use it.
        MakeConnect()
        Try
            ' The joins are written in the WHERE clause, so a sample with no matching company,
            ' buyer, garment, user, enquiry, cost, season, UOM or purchase unit row returns no
            ' header row. Style 103 formats dates as dd/mm/yyyy, and style 108 formats ReqTime as
            ' hh:mi:ss. Val turns the integer into a Double whose text is the plain number, so 42
            ' becomes "42" in the SQL.
            strSql = " Select S.SamplesNo as SamplesNo,S.SampNo SampNo,Convert(Varchar(10),S.SampDate,103)as SampDate, C.Company as Company," & _
            "C.CompanyId as CompanyID," & _
            "B.Buyer as Buyer,B.BuyerID as BuyerID,  " & _
            "G.Garment,G.GarmentID,S.OrderNo, S.Style,S.ArtNo,U.UserName as UserName,U.UserId as UserId,  " & _
            "E.EnqsNo as EnqsNo,E.EnqNo as EnqNo,Convert(Varchar(10),E.EnqDt,103)as EnqDt,  " & _
            "cost.CostsNo as CostsNo,cost.CostNo as CostNo, Convert(Varchar(10),cost.CostDt,103)as CostDt,   " & _
            "ses.SeasonId as SeasonId,ses.Season as Season,Uom.UOMId as UOMId,uom.UOMDesc as UOMDesc,   " & _
            "S.ModelNo,S.WITHGSP,S.Fabric,S.PackingIns,SuppId,K.UnitName  as UnitName,Instructions,S.Type as Type,S.Quantity as Quantity,S.SampleType as SampleType,S.Reference as Reference," & _
            "    Convert(Varchar(10),S.DelReqdate,103)as DelReqDate,convert(varchar(10),S.ReqTime,108) as ReqTime,S.MFinished as MFinished,S.Amendhis as Amendhis" & _
            "  from tblSampleHdr S,tblCompanyMst C,TblBuyerMst B,tblGarmentMst G,   " & _
            "TblUsermst U,tblEnqHdr E,CostHdr cost,tblSeasonMst Ses,tblUomMst Uom,KPurchaseUnit as K   " & _
            "Where(1 = 1 And C.CompanyID = S.CompId And B.BuyerID = S.BuyerID)   " & _
            "And G.GarmentID=S.GarmentID    and S.UserId=U.UserId and S.EnqNo=E.EnqNo and S.CostNo=cost.CostNo " & _
            " and S.SeasonId=Ses.SeasonId and S.UOMId=Uom.UomId and S.SuppId=K.TypeId " & _
            " and S.SampNo=" & Val(lngSampNo)
            SqlDataAdap = New SqlClient.SqlDataAdapter(strSql, SqlCon)
            SqlDataAdap.Fill(DS, "tblHeader")

            ' The distinct sizes, in SizeSlno order, give the size columns for the colour-by-size
            ' quantities loaded next.
            strSql = " Select Distinct Asize,SizeSlno from tblSampleAssort Where SampNo=" & Val(lngSampNo) & " Order by SizeSlno"
            SqlDataAdap = New SqlClient.SqlDataAdapter(strSql, SqlCon)
            SqlDataAdap.Fill(DS, "tblAssortSize")

            ' Rows are sorted by colour first and then by size, so each colour's quantities appear
            ' in the same order as the sizes in tblAssortSize.
            strSql = " Select ColorId,Colour, ASize, SizeSlNo, ColorSlNO, OrdQty from tblSampleAssort Where SampNo = " & lngSampNo & " Order BY ColorSlNo , SizeSlNo "
            SqlDataAdap = New SqlClient.SqlDataAdapter(strSql, SqlCon)
            SqlDataAdap.Fill(DS, "tblSampleAssort")
'fabric
            strSql = " select F.FabID as FabId,F.ItemCode as ItemCode,Position,Fabric_ColorId,C.ColorDesc as ColorDesc, " & _
                     " Garment_ColorId,G.Garment as Garment, S.Qty,Cons,Com.Content as Composition,F.GSM as GSM, " & _
                     " U.UOMId as UOMId,U.UOMCode as UOMcode,Allow,TotCons,St.StylishId as StylishId,St.StylishDesc as StylishDesc, " & _
                     " FromQuasanix,MainFabric,Source, SuppId,Gen.AccName as AccName,Remarks  " & _
                     " from tblSampleFabricDtl as S,TblFabricmst as F,TblcolorMst C,TblGarmentmst G, " & _
                     " TblUOMMst as U,TblStylishMst as St,tblGenMst as Gen, TblContentMst as Com where 1=1 " & _
                     " and S.FabId=F.FabId and  S.Fabric_ColorId=C.ColorId  " & _
                     " and S.Garment_ColorId=G.GarmentId and S.UOMId=U.UOMId   " & _
                     " and S.StylishId=St.StylishId and S.SuppId=Gen.AccId and Com.Contentid=F.Contentid and S.SampNo= " & Val(lngSampNo) & " Order by SlNO"
            ' A fabric line appears only if every joined master has a match, including the content
            ' row reached through the fabric's Contentid.
            SqlDataAdap = New SqlClient.SqlDataAdapter(strSql, SqlCon)
            SqlDataAdap.Fill(DS, "tblSampleFabricDtls")

            ' As in the fabric query, Garment_ColorId is matched against GarmentId in the garment
            ' master.
            strSql = " select T.TrimID as TrimId,T.ItemCode as ItemCode,Garment_ColorId,G.Garment as Garment,GrSize,S.Qty as Qty,Cons, " & _
                     " U.UOMId as UOMId,U.UomCode as UomCode,Allow,TotCons,St.StylishId as StylishId,St.StylishDesc as StylishDesc, " & _
                     " FromQuasanix,source,suppId,Gen.AccName as AccName,Remarks  " & _
                     " from tblSampleTrims as S,tblTrimMst as T,TblGarmentmst as G,TblUOMMst as U, " & _
                     " TblStylishMst as St,tblGenMst as Gen where 1=1 " & _
                     " and S.TrimID=T.TrimID and S.Garment_ColorId=G.GarmentId and S.UOMId=U.UOMId  " & _
                     " and S.StylishId=St.StylishId and S.SuppId=Gen.AccId and S.SampNo = " & Val(lngSampNo) & " Order by TSLNO "
            SqlDataAdap = New SqlClient.SqlDataAdapter(strSql, SqlCon)
            SqlDataAdap.Fill(DS, "tblSampleTrims")

            ' Production processes come back in the order in which they were entered for the
            ' sample.
            strSql = "Select P.ProdProcessId,ProdName from tblProdProcessMst P,tblSampleProdDtl S Where P.ProdProcessId=S.ProdProcessID And S.SampNo=" & Val(lngSampNo) & " Order by S.SLNO"
            SqlDataAdap = New SqlClient.SqlDataAdapter(strSql, SqlCon)
            SqlDataAdap.Fill(DS, "tblSampleProdProcess")

            strSql = "Select AppDesc,ExpDt from tblSampApp Where SampNo = " & Val(lngSampNo) & " Order by SLNO"
            SqlDataAdap = New SqlClient.SqlDataAdapter(strSql, SqlCon)
            SqlDataAdap.Fill(DS, "tblSampApp")


            ' The importer name is looked up in the buyer master by the header's ImporterId.
            strSql = "Select Buyer as Importer  from tblSampleHdr as H,tblBuyerMst as B Where B.BuyerId=H.ImporterId " & _
           				 " and SampNo = " & Val(lngSampNo)
            SqlDataAdap = New SqlClient.SqlDataAdapter(strSql, SqlCon)
            SqlDataAdap.Fill(DS, "tblImporter")
            

            ' All queries have finished by this point; the connection is closed in the Finally
            ' block once the XML is built from DS.
            Dim xmlDoc As New XmlDocument 
            ' The result of GetXMLDoc replaces the empty XmlDocument created on the line above.
            xmlDoc = GetXMLDoc(DS)
            ' Any failure above is passed on to the caller.
            SampleTranRet = xmlDoc
        Catch ex As Exception
            ' Throw with no argument rethrows the same exception and keeps its original stack
            ' trace.
            Throw
        Finally
            DisposeConnect()

        End Try

    End Function
   <WebMethod(Description:="Sampling Photo Retrive")> _
  Public Function SamplingPhotoRetrive(ByVal lngCostno As Integer) As DataSet
     Dim sqlcommand As SQLClient.SqlCommand
     Dim sqlparam As New SqlParameter
     DS = New DataSet

     MakeConnect()
     Try
         sqlcommand = New SQLClient.SqlCommand
         sqlparam = New SqlParameter
         With sqlcommand

             .Connection = SqlCon
             .CommandText = "SH_PictureRet"
             .CommandType = CommandType.StoredProcedure
             ' The command joins sqlTran. If that field is Nothing, the command runs outside any
             ' transaction.
             .Transaction = sqlTran
         End With


         ' Val returns a Double, so the type of this parameter is inferred from a Double value.
         sqlparam = sqlcommand.Parameters.Add("@SampNo", Val(lngCostno))
         SqlDataAdap = New SqlClient.SqlDataAdapter(sqlcommand)
         ' Fill with no table name creates tables named Table, Table1 and so on, one for each
         ' result set the procedure returns.
         SqlDataAdap.Fill(DS)

         ' On failure the Catch passes the error on to the caller.
         SamplingPhotoRetrive = DS
     Catch ex As Exception
         Throw
     Finally
         ' The connection is released on both the success path and the rethrow path.
         DisposeConnect()

     End Try


 End Function
End Class
