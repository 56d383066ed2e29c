Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Math
Imports System.Web.Mail
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.DBNull

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region " Masters "

    ''' Grey Issue Delete'
    <WebMethod(Description:="Grey Issue Delete")> _
    Public Function GreyDeleteIssue(ByVal lngIssNo As Long, ByVal lngPONo As Long) As String
        Dim SqlCmd As SqlCommand
        Dim SqlSParam As SqlParameter = New SqlParameter
        Dim strErrMessage As String
        MakeConnect()
        ' The shared sqlTran field holds this transaction. It is committed only after
        ' GreyIssUpdDtl and kGreyIssueDel have both run. The method returns Nothing on success and
        ' the SQL error text when a SqlException occurs. Any other exception leaves the method
        ' after Finally closes the connection.
        sqlTran = SqlCon.BeginTransaction
        Try

            SqlCmd = New SqlCommand
            SqlSParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kGreyIssueDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' Val turns the Long into a Double, and Parameters.Add with a value infers the SQL
            ' type from that value, so the issue number reaches kGreyIssueDel as a float.
            SqlSParam = SqlCmd.Parameters.Add("@IssueNo", Val(lngIssNo))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            ' GreyIssUpdDtl gets the purchase order number, a 0 flag and the issue number. It runs
            ' before kGreyIssueDel executes, so its work happens while the issue still exists in
            ' the database.
            Call GreyIssUpdDtl(lngPONo, 0, lngIssNo)
            SqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch SqlExec As SqlException
            ' Rollback undoes the commands run on sqlTran. The message becomes the return value,
            ' so the caller gets a string instead of an exception for database errors.
            sqlTran.Rollback()
            strErrMessage = SqlExec.Message
        Finally
            SqlSParam = Nothing
            SqlCmd = Nothing
            ' sqlTran is a class-level field used by other methods in this class, so it is cleared
            ' and the finished transaction is not left behind for the next call.
            sqlTran = Nothing
            DisposeConnect()
        End Try
        Return strErrMessage
    End Function


    <WebMethod(Description:="STOCK CHECK")> _
Public Function StockCheck(ByVal lngIssNo As Long, ByVal lngWONo As Long, ByVal OpType As String) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlSParam As SqlParameter = New SqlParameter
        Dim Strsql As String
        ' DS is a class field. It is replaced with a fresh DataSet on every call so that tables
        ' from an earlier method never appear in this result.
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlSParam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "KFabIssueStockCheck"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlSParam = SqlCmd.Parameters.Add("@IssueNO", Val(lngIssNo))
            SqlSParam = SqlCmd.Parameters.Add("@WONO", Val(lngWONo))
            ' Trim strips surrounding spaces, e.g. " I " is sent as "I", so padding from the
            ' client is not passed to the procedure.
            SqlSParam = SqlCmd.Parameters.Add("@OpType", Trim(OpType))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            ' No table name is given, so Fill adds one table per result set of the procedure,
            ' named Table, Table1 and so on.
            SqlDataAdap.Fill(DS)
            ' The filled DataSet is disconnected, so the connection can be released before
            ' GetXMLDoc converts it.
            DisposeConnect()
            Dim xmldoc As XmlDocument = New XmlDocument
            xmldoc = GetXMLDoc(DS)
            Return xmldoc

        Catch ex As Exception
            DisposeConnect()
            ' Throw with no argument rethrows the same exception with its original stack, after
            ' the connection has been closed.
            Throw
        End Try
    End Function

    <WebMethod(Description:="STOCK CHECK")> _
Public Function IPOQTY(ByVal lngorderID As Integer, ByVal lngFabId As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlSParam As SqlParameter = New SqlParameter
        Dim Strsql As String
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlSParam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "KFabIPOQTY"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Both integer ids pass through Val and are sent as Double values, e.g. order 15 and
            ' fabric 3 go as 15.0 and 3.0.
            SqlSParam = SqlCmd.Parameters.Add("@OrderID", Val(lngorderID))
            SqlSParam = SqlCmd.Parameters.Add("@FabID", Val(lngFabId))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmldoc As XmlDocument = New XmlDocument
            xmldoc = GetXMLDoc(DS)
            Return xmldoc
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

#End Region

#Region "Reports"

    '''  Fabric General Issue Print '
    <WebMethod(Description:="Fabric General Issue Print")> _
    Public Function FabGenIssuePrint(ByVal lngIssueNO As Integer, ByVal Type As String) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlSParam As SqlParameter = New SqlParameter
        Dim Strsql As String
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlSParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kfabGenIssPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            ' The issue number and the trimmed Type string are the only inputs. Every result set
            ' returned by kfabGenIssPrint ends up in the document.
            SqlSParam = SqlCmd.Parameters.Add("@IssueNo", Val(lngIssueNO))
            SqlSParam = SqlCmd.Parameters.Add("@Type", Trim(Type))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmldoc As XmlDocument = New XmlDocument
            xmldoc = GetXMLDoc(DS)
            Return xmldoc
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' BOM Raw METerial Status'

    <WebMethod(Description:="BOM Raw Material Status")> _
Public Function BomRawMat(ByVal lngWONO As Integer, ByVal con As String) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlSParam As SqlParameter = New SqlParameter
        Dim Strsql As String
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlSParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "KBomRawMat"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlSParam = SqlCmd.Parameters.Add("@WONO", Val(lngWONO))
            ' con is sent trimmed as a string parameter next to the work order number.
            SqlSParam = SqlCmd.Parameters.Add("@con", Trim(con))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmldoc As XmlDocument = New XmlDocument
            xmldoc = GetXMLDoc(DS)
            Return xmldoc
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

#End Region

#Region "  Quasanix Processes "

    <WebMethod(Description:="Booked Order Details")> _
    Public Function BookedOrder(ByVal StrSel As String, ByVal strCond As String) As XmlDocument

        ' This method uses local dataset and adapter variables, not the shared DS and SqlDataAdap
        ' fields, so those fields are left untouched.
        Dim dsDetails As DataSet = New DataSet("Details")
        Dim SqlDataAdap As SqlDataAdapter = New SqlDataAdapter
        Dim SqlCmd As SqlCommand = New SqlCommand
        Dim SqlSParam As SqlParameter = New SqlParameter
        Try
            MakeConnect()
            'Connection for database'
            'make use of this function for the connection of the database'
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "ProBookOrders"
                .CommandType = CommandType.StoredProcedure
            End With
            ' StrSel and strCond are bound as parameter values, not joined into SQL text in this
            ' method.
            SqlSParam = SqlCmd.Parameters.Add("@strSel", Trim(StrSel))
            SqlSParam = SqlCmd.Parameters.Add("@strcond", Trim(strCond))
            SqlDataAdap.SelectCommand = SqlCmd
            SqlDataAdap.Fill(dsDetails)
            Dim XmlDoc As XmlDocument = New XmlDocument
            XmlDoc = GetXMLDoc(dsDetails)
            Return XmlDoc

        Catch SqlExec As SqlException
            ' On a SqlException the message only goes to debug output. The function then ends
            ' without a Return, so the caller receives Nothing instead of an error.
            Debug.Write(SqlExec.Message)
        Finally
            ' Finally closes the connection on both paths, including after the Return above has
            ' produced the document.
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Order Finished Entry")> _
    Public Function OrderFinished(ByVal strCond As String) As XmlDocument

        Dim dsDetails As DataSet = New DataSet("Details")
        Dim SqlDataAdap As SqlDataAdapter = New SqlDataAdapter
        Dim SqlCmd As SqlCommand = New SqlCommand
        Dim SqlSParam As SqlParameter = New SqlParameter
        Try
            MakeConnect()
            'Connection for database'
            'make use of this function for the connection of the database'
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "ProOrderFinished"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Only one trimmed condition is sent. Errors behave as in BookedOrder: a SqlException
            ' makes the function return Nothing.
            SqlSParam = SqlCmd.Parameters.Add("@strcond", Trim(strCond))
            SqlDataAdap.SelectCommand = SqlCmd
            SqlDataAdap.Fill(dsDetails)
            Dim XmlDoc As XmlDocument = New XmlDocument
            XmlDoc = GetXMLDoc(dsDetails)
            Return XmlDoc

        Catch SqlExec As SqlException
            Debug.Write(SqlExec.Message)
        Finally
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Order Finished Entry")> _
   Public Function ProdProcessRet() As XmlDocument

        Dim dsDetails As DataSet = New DataSet("Details")
        Dim SqlDataAdap As SqlDataAdapter = New SqlDataAdapter
        Dim SqlCmd As SqlCommand = New SqlCommand
        Dim SqlSParam As SqlParameter = New SqlParameter
        Try
            MakeConnect()
            'Connection for database'
            'make use of this function for the connection of the database'
            With SqlCmd
                .Connection = SqlCon
                ' rProdProcessRet takes no parameters, and its result sets are returned unchanged.
                .CommandText = "rProdProcessRet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlDataAdap.SelectCommand = SqlCmd
            SqlDataAdap.Fill(dsDetails)
            Dim XmlDoc As XmlDocument = New XmlDocument
            XmlDoc = GetXMLDoc(dsDetails)
            Return XmlDoc

        Catch SqlExec As SqlException
            Debug.Write(SqlExec.Message)
        Finally
            DisposeConnect()
        End Try
    End Function

#End Region

#Region " Sharing Related Web Methods "

    <WebMethod(Description:="Default Details To Get")> _
    Public Function DefaultDetails(ByVal strType As String) As XmlDocument

        Dim SqlCmd As SqlCommand
        Dim SqlSParam As SqlParameter = New SqlParameter
        Dim Strsql As String
        DS = New DataSet
        MakeConnect()
        Try
            ' Each of the four queries joins tblLoadDtl by ItemID for one Type letter (Y, F, T, P)
            ' and sorts by L.SLno. Every returned table therefore keeps the load order of items
            ' for the given garment type.
            Strsql = " Select T.ItemType,T.TypeID,C.ContentID,C.Content,Y.YarnID,Y.YarnName,Y.ItemCode," & _
                " Y.Width,CT.Counts,CT.CountID,Y.Color as Color,Y.Rate  from tblYarnMst Y,tblTypeMst T,tblContentMst C,tblCountMst Ct,tblLoadDtl L  " & _
                " Where Y.YarnID = L.ItemID And Y.TypeID = T.TypeID And C.ContentID = Y.contentID And CT.CountID=Y.CountID And L.GarType=@GarType And L.Type='Y' Order by L.SLno "
            SqlDataAdap = New SqlDataAdapter(Strsql, SqlCon)
            ' The garment type is bound as @GarType rather than concatenated. Because of Trim, "
            ' Shirt " and "Shirt" fetch the same rows.
            SqlDataAdap.SelectCommand.Parameters.Add("@GarType", Trim(strType))
            ' Fill creates the named table even when no rows match, so the client always finds
            ' tblDefaultYarnDetails, possibly empty.
            SqlDataAdap.Fill(DS, "tblDefaultYarnDetails")

            ' tblTypeMst is joined twice: T gives the fabric type and W gives the weave, returned
            ' as Weaven.
            Strsql = " Select T.ItemType,T.TypeID,C.ContentID,C.Content,F.FabID,F.WeavenID,W.ItemType as Weaven,F.ItemCode," & _
            " F.GSM, Ct.Counts, Ct.CountId, F.Color, F.Rate from tblFabricMst F,tblTypeMst T,tblContentMst C,tblCountMst Ct,tblTypeMst W,tblLoadDtl L " & _
            " Where F.FabID = L.ItemID And F.TypeID = T.TypeID And C.ContentID = F.contentID And W.TypeID = F.WeavenID " & _
            " And CT.CountID=F.CountID And L.GarType=@GarType And L.type='F' Order by L.SLNO"
            ' Each query needs its own command text, so a new adapter is built. All four use the
            ' same SqlCon.
            SqlDataAdap = New SqlDataAdapter(Strsql, SqlCon)
            SqlDataAdap.SelectCommand.Parameters.Add("@GarType", Trim(strType))
            SqlDataAdap.Fill(DS, "tblDefaultFabricDetails")

            Strsql = " Select T.TrimID,T.ItemDesc,T.TypeID,Ty.ItemType,T.ContentID,C.Content, " & _
             " T.ItemCode, T.ITColor, T.ITColor, T.ITSize, T.ITStyle  from tblTrimMst T,tblTypeMst Ty,tblContentMst C,tblLoadDtl L " & _
             " Where Ty.TypeID = T.TypeID And C.ContentID = T.ContentID And L.ItemID = T.TrimID " & _
             " And L.GarType=@GarType And L.Type='T' Order by L.SLNO "
            SqlDataAdap = New SqlDataAdapter(Strsql, SqlCon)
            SqlDataAdap.SelectCommand.Parameters.Add("@GarType", Trim(strType))
            SqlDataAdap.Fill(DS, "tblDefaultTrimDetails")

            ' Processes match L.ItemId to P.ProdProcessId, and the id column returned is the load
            ' table's ItemID.
            Strsql = " Select L.ItemID,P.ProdName,P.ProdPurchase from tblProdProcessMst P,tblLoadDtl L  where L.GarType=@GarType And L.Type='P' And L.ItemId=P.ProdProcessId  ORder by L.SLNO"
            SqlDataAdap = New SqlDataAdapter(Strsql, SqlCon)
            SqlDataAdap.SelectCommand.Parameters.Add("@GarType", Trim(strType))
            SqlDataAdap.Fill(DS, "tblDefaultProcessDetails")

            ' The connection is closed only after all four tables are filled. An error in any
            ' query goes to the Catch, which closes the connection and rethrows, so no partial
            ' document is returned.
            DisposeConnect()
            Dim xmldoc As XmlDocument = New XmlDocument
            xmldoc = GetXMLDoc(DS)
            Return xmldoc
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try

    End Function

    <WebMethod(Description:="Sample Details To Get")> _
    Public Function ComponentRet(ByVal lngOrderID As Integer, ByVal lngGarmentId As Integer) As XmlDocument

        Dim SqlCmd As SqlCommand
        Dim SqlSParam As SqlParameter = New SqlParameter
        Dim Strsql As String
        DS = New DataSet
        MakeConnect()
        Try

            ' Val yields a number, so only digits are joined into the SQL, e.g. 42 gives "Where
            ' OrderID=42". Distinct removes repeated sizes across assortment rows while SizeSlno
            ' keeps the size order.
            Strsql = " Select Distinct Asize,SizeSlno from tblAssortDtl Where OrderID=" & Val(lngOrderID) & " Order by SizeSlno"
            SqlDataAdap = New SqlDataAdapter(Strsql, SqlCon)
            SqlDataAdap.Fill(DS, "tblAssortSize")
            ' Only components with CType 'M' that are linked to the garment are returned, in the
            ' garment's own slno order.
            Strsql = " Select Component,C.ComponentID from tblGarCompMst G ,tblComponentMst C Where G.GarmentID=" & Val(lngGarmentId) & " And G.componentID=C.ComponentID and C.CType='M' order by g.slno"
            SqlDataAdap = New SqlDataAdapter(Strsql, SqlCon)
            SqlDataAdap.Fill(DS, "tblComponentRet")
            DisposeConnect()
            Dim xmldoc As XmlDocument = New XmlDocument
            xmldoc = GetXMLDoc(DS)
            Return xmldoc
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try

    End Function

#End Region

#Region " Default Record SAVE "
    <WebMethod(Description:="Default Save")> _
    Public Function DefaultSave(ByVal xmlDoc As XmlDocument, ByVal GetFilePathName As String) As String
        Dim SqlCmd As SqlCommand
        Dim SqlSParam As SqlParameter = New SqlParameter
        Dim strErrMsg As String
        Dim dsDefault As New DataSet("tblDefDtl")
        ' RetDataSet rebuilds a DataSet from the posted XML and replaces the empty one created
        ' above. Rows are read from its tblDefDtl table, using the ItemID, Type and GarmentType
        ' columns.
        dsDefault = RetDataSet(xmlDoc)
        MakeConnect()
        ' Both passes below share this transaction, so either all deletes and saves are kept or,
        ' after a SqlException, none are.
        sqlTran = SqlCon.BeginTransaction
        Dim intCnt As Integer
        Try
            Try
                ' If the XML has no tblDefDtl table, the lookup gives Nothing. Reading Count then
                ' throws NullReferenceException, and the empty Catch treats this as nothing to
                ' process.
                If dsDefault.Tables("tblDefDtl").Rows.Count <> 0 Then
                    With dsDefault.Tables("tblDefDtl")
                        ' The first pass calls kDefaultSave with OpType Delete for every row. For
                        ' rows A and B the call order is Delete A, Delete B, Save A, Save B.
                        For intCnt = 0 To .Rows.Count - 1

                            SqlCmd = New SqlCommand
                            SqlSParam = New SqlParameter
                            SqlCmd.Connection = SqlCon
                            SqlCmd.CommandText = "kDefaultSave"
                            SqlCmd.CommandType = CommandType.StoredProcedure
                            SqlSParam = SqlCmd.Parameters.Add("@ItemID", Val(.Rows(intCnt).Item("ItemID")))
                            SqlSParam = SqlCmd.Parameters.Add("@Type", Trim(.Rows(intCnt).Item("Type")))
                            SqlSParam = SqlCmd.Parameters.Add("@GarmentType", Trim(.Rows(intCnt).Item("GarmentType")))
                            SqlSParam = SqlCmd.Parameters.Add("@OpType", Trim("Delete"))
                            SqlCmd.Transaction = sqlTran
                            SqlCmd.ExecuteNonQuery()
                        Next
                    End With
                End If
            Catch ex As NullReferenceException

            End Try
            Try
                If dsDefault.Tables("tblDefDtl").Rows.Count <> 0 Then
                    With dsDefault.Tables("tblDefDtl")
                        For intCnt = 0 To .Rows.Count - 1
                            SqlCmd = New SqlCommand
                            SqlSParam = New SqlParameter
                            SqlCmd.Connection = SqlCon
                            SqlCmd.CommandText = "kDefaultSave"
                            SqlCmd.CommandType = CommandType.StoredProcedure
                            SqlSParam = SqlCmd.Parameters.Add("@ItemID", Val(.Rows(intCnt).Item("ItemID")))
                            SqlSParam = SqlCmd.Parameters.Add("@Type", Trim(.Rows(intCnt).Item("Type")))
                            SqlSParam = SqlCmd.Parameters.Add("@GarmentType", Trim(.Rows(intCnt).Item("GarmentType")))
                            ' The second pass sends the same rows with OpType Save, and it starts
                            ' only after every Delete has run.
                            SqlSParam = SqlCmd.Parameters.Add("@OpType", Trim("Save"))
                            SqlCmd.Transaction = sqlTran
                            SqlCmd.ExecuteNonQuery()
                        Next
                    End With
                End If
            Catch ex As NullReferenceException

            End Try
            ' Commit and close are reached only when neither pass raised a SqlException.
            sqlTran.Commit()
            DisposeConnect()
        Catch SqlExec As SqlException
            sqlTran.Rollback()
            DisposeConnect()
            ' A trailing "~" is appended, e.g. "Timeout expired" becomes "Timeout expired~". On
            ' success strErrMsg stays Nothing.
            strErrMsg = SqlExec.Message & "~"
        End Try
        Return strErrMsg
    End Function

#End Region

#Region " Retrieval Web Methods "
    <WebMethod(Description:="Sample Details To Get")> _
    Public Function SelBuyerRet(ByVal lngUserID As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlSParam As SqlParameter = New SqlParameter
        Dim Strsql As String
        DS = New DataSet
        MakeConnect()
        Try

            ' Every row carries a constant BuyerControl of 1. Buyers come from tblBuyerLog links
            ' for the user, in log SLNO order, and the user id is joined into the SQL as a number
            ' produced by Val.
            Strsql = " Select 1 as BuyerControl,B.BuyerId,Buyer,shcode " & _
            " from tbluserMSt U,tblBuyerLog L,tblBuyerMst B " & _
            " Where U.UserID=" & Val(lngUserID) & " And U.UserID=L.UserID And L.BuyerID=B.BUyerID ORder by L.SLNO "

            SqlDataAdap = New SqlDataAdapter(Strsql, SqlCon)
            SqlDataAdap.Fill(DS, "tblBuyerSelDtl")


            DisposeConnect()
            Dim xmldoc As XmlDocument = New XmlDocument
            xmldoc = GetXMLDoc(DS)
            Return xmldoc
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
    <WebMethod(Description:="System Details To Get")> _
    Public Function sysRet() As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlSParam As SqlParameter = New SqlParameter
        Dim Strsql As String
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlSParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kSysRet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' kSysRet takes no parameters. If any exception is raised, the empty Catch discards it
            ' and the function returns Nothing.
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmldoc As XmlDocument = New XmlDocument
            xmldoc = GetXMLDoc(DS)
            Return xmldoc
        Catch ex As Exception

        End Try

    End Function
    <WebMethod(Description:="Color & Size Details to Get")> _
    Public Function ColorSizeRet(ByVal lngOrderid As Long, ByVal Optype As String, ByVal StrCond As String) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlSParam As SqlParameter = New SqlParameter
        Dim Strsql As String

        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlSParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "bColorSizeRet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' The order id goes through Val, while Optype and StrCond are trimmed before being
            ' sent to bColorSizeRet.
            SqlSParam = SqlCmd.Parameters.Add("@Orderid", Val(lngOrderid))
            SqlSParam = SqlCmd.Parameters.Add("@Optype", Trim(Optype))
            SqlSParam = SqlCmd.Parameters.Add("@StrCond", Trim(StrCond))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmldoc As XmlDocument = New XmlDocument
            xmldoc = GetXMLDoc(DS)
            Return xmldoc
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    <WebMethod(Description:="Order and Color & Size Details to Get")> _
    Public Function bSpecOrderColorSizeRet(ByVal LngIpono As Long, ByVal StrCond As String) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlSParam As SqlParameter = New SqlParameter
        Dim Strsql As String
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlSParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "bSpecOrderColorSizeRet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' If an exception is raised here, the empty Catch discards it and the function returns
            ' Nothing, as in sysRet.
            SqlSParam = SqlCmd.Parameters.Add("@Ipono", Val(LngIpono))
            SqlSParam = SqlCmd.Parameters.Add("@StrCond", Trim(StrCond))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmldoc As XmlDocument = New XmlDocument
            xmldoc = GetXMLDoc(DS)
            Return xmldoc
        Catch ex As Exception

        End Try
    End Function

#End Region
End Class
