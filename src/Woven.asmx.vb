Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports system.Data
Imports system.Data.SqlClient
Imports System.Xml.XPath

Imports Microsoft.Win32
Imports System.Management
Partial Public Class WovenService
    Inherits System.Web.Services.WebService
#Region "Web Sevice"
    ''' <summary>
    ''' Each web method calls MakeConnect before it uses this connection and calls DisposeConnect in
    ''' its Finally block. The write methods call BeginTransaction on it right after MakeConnect, so
    ''' the connection must already be open at that point.
    ''' </summary>
    Public SqlCon As SqlConnection
    ''' <summary>
    ''' Only the Ret methods fill this field, and each one first replaces it with a new DataSet. The
    ''' save methods declare a local ds, and because Visual Basic names ignore case, that local
    ''' hides this field inside those methods.
    ''' </summary>
    Public DS As DataSet
    ''' <summary>
    ''' Every method assigns this adapter, but only the Ret methods call Fill on it. The write
    ''' methods run their commands with ExecuteNonQuery instead.
    ''' </summary>
    Public SqlDataAdap As SqlDataAdapter
    ''' <summary>
    ''' Holds the transaction for the current write call. Every command in a write method is given
    ''' it, because SqlClient refuses to run a command on a connection with a pending local
    ''' transaction unless that command is enlisted in it. The Finally blocks set it back to
    ''' Nothing.
    ''' </summary>
    Public sqlTran As SqlTransaction

  
    ''' <summary>
    ''' Deletes one country through the rCountryDelete procedure inside its own transaction. It
    ''' returns Nothing when the procedure succeeds and the SqlException message when it fails.
    ''' Other exception types are not caught here; they reach the caller after the connection is
    ''' disposed.
    ''' </summary>
    <WebMethod(Description:="Country Master Delete")> _
    Public Function rCountryDelete(ByVal intCountryId As Integer) As String

        Dim SqlCmd As SqlCommand
        Dim prmTmp As New SqlParameter
        Dim lngErrCode As Long
        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            SqlCmd = New SqlCommand
            prmTmp = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rCountryDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' Val turns the integer into a Double, so this parameter takes its type from that
            ' Double rather than being declared Int as in the Ret methods.
            prmTmp = SqlCmd.Parameters.Add("@CountryId", Val(intCountryId))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlCmd.ExecuteNonQuery()
            ' Commit runs only when ExecuteNonQuery returned without throwing.
            sqlTran.Commit()
          
        Catch SqlExcep As SqlException
            ' Undoes whatever the procedure did inside this transaction before it raised the
            ' error.
            sqlTran.Rollback()
            rCountryDelete = SqlExcep.Message
        Finally
            prmTmp = Nothing
            sqlTran = Nothing
            prmTmp = Nothing
            Call DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Saves one garment header and its component links as a single unit. RetDataSet converts the
    ''' XML, the first row of tblGarmentMst goes to rGarmentSave, and each row of tblGarCompMst then
    ''' goes to rGarmentCompSave under the same transaction. Any SqlException therefore rolls back
    ''' the header and every link together. Returns Nothing on success, or the error message
    ''' followed by "~".
    ''' </summary>
    <WebMethod(Description:="Garment Component Master Save")> _
    Public Function rGarmentSave(ByVal xmlDoc As XmlDocument, ByVal GetFilePathName As String) As String
        Dim SqlCmd As SqlCommand
        Dim prmTmp As New SqlParameter
        Dim lngErrCode As Long
        Dim ds As New DataSet
        Dim intCompCtr As Integer
        Dim intMstRow As Integer
        Dim lngcmpId As Integer
        Dim parVar As SqlParameter
        ' This runs outside the Try, so an exception while converting the XML reaches the caller
        ' before any connection is opened.
        ds = RetDataSet(xmlDoc)
        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            ' With no tables, no procedure runs, but the empty transaction is still committed and
            ' Nothing is returned.
            If ds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                prmTmp = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "rGarmentSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' Only the first master row is read; any further rows in tblGarmentMst are
                ' ignored.
                Dim drwMst As DataRow = ds.Tables("tblGarmentMst").Rows(0)
                prmTmp = SqlCmd.Parameters.Add("@Garment", Trim(drwMst.Item("Garment")))
                ' The parameter is InputOutput so the procedure can hand back an id. The input
                ' passes through Val, which reads only leading numeric text, so an empty GarmentId
                ' is sent as 0.
                parVar = SqlCmd.Parameters.Add("@GarmentId", Val(drwMst.Item("GarmentId")))
                parVar.Direction = ParameterDirection.InputOutput
                parVar.SqlDbType = SqlDbType.Int
                ' Text columns are trimmed of leading and trailing spaces before being sent;
                ' numeric ones like DivID go through Val.
                prmTmp = SqlCmd.Parameters.Add("@Type", Trim(drwMst.Item("Type")))
                prmTmp = SqlCmd.Parameters.Add("@Gender", Trim(drwMst.Item("Gender")))
                prmTmp = SqlCmd.Parameters.Add("@DivId", Val(drwMst.Item("DivID")))
                prmTmp = SqlCmd.Parameters.Add("@OpType", Trim(drwMst.Item("OpType")))
                SqlCmd.ExecuteNonQuery()

                ' For OpType "New" the id is read back from the output parameter; for any other
                ' OpType the id already in the row is reused. Example: OpType "New" with GarmentId
                ' 0, and the procedure writes back 57, so every component below is saved under 57.
                If Trim(drwMst.Item("OpType")) = "New" Then
                    lngcmpId = parVar.Value
                Else : lngcmpId = Val(drwMst.Item("GarmentId"))
                End If
                drwMst = Nothing
                ' Components are processed only when a second table exists, and that table is then
                ' fetched by name, so it must be called tblGarCompMst.
                If ds.Tables.Count > 1 Then
                    Dim tblGarCmp As DataTable = ds.Tables("tblGarCompMst")
                    ' Makes one rGarmentCompSave call per component row, all with the same garment
                    ' id. For garment 57 with components 3 and 8, the procedure runs twice, with
                    ' (57, 3) and then (57, 8).
                    For intMstRow = 0 To tblGarCmp.Rows.Count - 1
                        SqlCmd = New SqlCommand
                        prmTmp = New SqlParameter
                        With SqlCmd
                            .Connection = SqlCon
                            .CommandText = "rGarmentCompSave"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With
                        ' lngcmpId comes from the master step above, so the header must be saved
                        ' before any component.
                        prmTmp = SqlCmd.Parameters.Add("@GarmentId", Val(lngcmpId))
                        prmTmp = SqlCmd.Parameters.Add("@ComponentId", Val(tblGarCmp.Rows(intMstRow).Item("ComponentId")))
                        SqlCmd.ExecuteNonQuery()

                    Next
                    tblGarCmp = Nothing
                End If
            End If
        
            ' This is reached only after the header call and every component call succeeded.
            sqlTran.Commit()
        Catch SqlExcep As SqlException
            sqlTran.Rollback()
            ' Here the message is followed by "~", while rCountryDelete and rGarmentDel return the
            ' bare message.
            rGarmentSave = SqlExcep.Message & "~"
        Finally
            prmTmp = Nothing
            sqlTran = Nothing
            prmTmp = Nothing
            parVar = Nothing
            Call DisposeConnect()
        End Try

    End Function
    ''' <summary>
    ''' Returns one garment's data as XML. It runs kGarmentMstRet without a transaction, loads every
    ''' result set into the DS field, and converts that DataSet with GetXMLDoc. Errors are rethrown
    ''' unchanged once the connection has been disposed.
    ''' </summary>
    <WebMethod(Description:="Company Details To Get")> _
    Public Function GarmentMstRet(ByVal lngGarmentId As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim prmTmp As New SqlParameter
        Dim lngErrCode As Long
        DS = New DataSet
        ' This call is outside the Try, so the Finally's DisposeConnect covers only failures that
        ' happen after the connection is made.
        Call MakeConnect()
        Try
            SqlCmd = New SqlCommand
            prmTmp = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kGarmentMstRet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' The parameter is declared Int up front; the Double from Val is converted to that
            ' type when the command is sent.
            prmTmp = SqlCmd.Parameters.Add("@GarmentId", System.Data.SqlDbType.Int)
            prmTmp.Value = Val(lngGarmentId)
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch exp As Exception
            Throw
        Finally
            Call DisposeConnect()
        End Try
    End Function

  
    ''' <summary>
    ''' Deletes one garment through rGarmentDel in a transaction, with the same result as
    ''' rCountryDelete: Nothing on success, or the SqlException message on failure.
    ''' </summary>
    <WebMethod(Description:="Garment Master Delete")> _
    Public Function rGarmentDel(ByVal intGarmentId As Integer) As String

        Dim SqlCmd As SqlCommand
        Dim prmTmp As New SqlParameter
        Dim lngErrCode As Long
        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            SqlCmd = New SqlCommand
            prmTmp = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rGarmentDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            prmTmp = SqlCmd.Parameters.Add("@GarmentId", Val(intGarmentId))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch SqlExcep As SqlException
            sqlTran.Rollback()
            rGarmentDel = SqlExcep.Message
        Finally
            sqlTran = Nothing
            prmTmp = Nothing
            SqlCmd = Nothing
            Call DisposeConnect()
        End Try
    End Function
#Region "fabric"
    <WebMethod(Description:="Fabric Master Save")> _
    Public Function FabricMstSave(ByVal xmlDoc As XmlDocument, ByVal strFilePathName As String) As String
        Dim SqlCmd As SqlCommand
     
        Dim prmTmp As New SqlParameter
        Dim lngErrCode As Long
        Dim ds As New DataSet
        Dim lngFabId As Integer
        ' Created before the If, so it still exists when its Value is read after commit, even if
        ' no table was sent.
        Dim parVar As SqlParameter = New SqlParameter
        ds = RetDataSet(xmlDoc)
        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If ds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                prmTmp = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "kFabricMstSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                Dim drwMst As DataRow = ds.Tables("tblFabricMst").Rows(0)
                ' Numeric columns go through Val, which keeps only leading numeric text
                ' (Val("12.5m") gives 12.5), and text columns go through Trim.
                prmTmp = SqlCmd.Parameters.Add("@TypeID", Val(drwMst.Item("TypeID")))

                prmTmp = SqlCmd.Parameters.Add("@ItemCode", Trim(drwMst.Item("ItemCode")))
                prmTmp = SqlCmd.Parameters.Add("@ContentID", Val(drwMst.Item("ContentID")))

                prmTmp = SqlCmd.Parameters.Add("@Width", Val(drwMst.Item("Width")))
                prmTmp = SqlCmd.Parameters.Add("@CountID", Val(drwMst.Item("CountID")))
                prmTmp = SqlCmd.Parameters.Add("@WeavenID", Trim(drwMst.Item("WeavenID")))
                prmTmp = SqlCmd.Parameters.Add("@Color", Trim(drwMst.Item("Color")))
                prmTmp = SqlCmd.Parameters.Add("@Rate", Val(drwMst.Item("Rate")))
                prmTmp = SqlCmd.Parameters.Add("@OpStock", Val(drwMst.Item("OpStock")))
                prmTmp = SqlCmd.Parameters.Add("@OpStockA", Val(drwMst.Item("OpStockA")))
                prmTmp = SqlCmd.Parameters.Add("@OpStockB", Val(drwMst.Item("OpStockB")))
                ' StockQty and Active are sent as trimmed text, not through Val.
                prmTmp = SqlCmd.Parameters.Add("@StockQty", Trim(drwMst.Item("StockQty")))
                prmTmp = SqlCmd.Parameters.Add("@Active", Trim(drwMst.Item("Active")))
                prmTmp = SqlCmd.Parameters.Add("@Unit", Trim(drwMst.Item("Unit")))
                prmTmp = SqlCmd.Parameters.Add("@SecUnit", Trim(drwMst.Item("SecUnit")))
                prmTmp = SqlCmd.Parameters.Add("@UserCode", Trim(drwMst.Item("UserCode")))
                prmTmp = SqlCmd.Parameters.Add("@WidthUnit", Trim(drwMst.Item("WidthUnit")))
                ' The parameter @LstUpDtOn reads the column LstUpdtOn. DataTable column lookup
                ' falls back to a case-insensitive match, so the differing spelling still finds
                ' that column.
                prmTmp = SqlCmd.Parameters.Add("@LstUpDtOn", Trim(drwMst.Item("LstUpdtOn")))
                prmTmp = SqlCmd.Parameters.Add("@Reference", Trim(drwMst.Item("Reference")))
                prmTmp = SqlCmd.Parameters.Add("@GSM", Val(drwMst.Item("GSM")))
                prmTmp = SqlCmd.Parameters.Add("@RateUOMId", Val(drwMst.Item("RateUOMId")))
                prmTmp = SqlCmd.Parameters.Add("@UOMId", Val(drwMst.Item("UOMId")))
                prmTmp = SqlCmd.Parameters.Add("@OpType", Trim(drwMst.Item("OpType")))
                parVar.ParameterName = "@FabID"
                ' This is trimmed text from the Fabid column; setting SqlDbType to Int two lines
                ' below makes SqlClient convert it when the command runs.
                parVar.Value = Trim(drwMst.Item("Fabid"))
                parVar.Direction = ParameterDirection.InputOutput
                parVar.SqlDbType = SqlDbType.Int
                ' Add returns the same parameter object, so parVar still refers to the one the
                ' procedure writes into.
                parVar = SqlCmd.Parameters.Add(parVar)

                SqlCmd.ExecuteNonQuery()
                drwMst = Nothing

            End If

            sqlTran.Commit()
            ' Output values are available once ExecuteNonQuery returns. If no table was sent,
            ' Value is still Nothing, which converts to 0, so the method returns "0".
            lngFabId = parVar.Value
            ' The Integer becomes its decimal text, so an id of 142 is returned as "142".
            FabricMstSave = lngFabId
        Catch SqlExcep As SqlException
            sqlTran.Rollback()
            FabricMstSave = SqlExcep.Message
        Finally

            SqlCmd = Nothing
            prmTmp = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try

    End Function


    ''' <summary>
    ''' Follows the same pattern as GarmentMstRet: runs kFabricMstDet for one fabric id and returns
    ''' every result set as XML through GetXMLDoc.
    ''' </summary>
    <WebMethod(Description:="Company Details To Get")> _
    Public Function FabricMstRet(ByVal lngFabId As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim prmTmp As New SqlParameter
        Dim lngErrCode As Long
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlCmd = New SqlCommand
            prmTmp = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kFabricMstDet"
                .CommandType = CommandType.StoredProcedure
            End With
            prmTmp = SqlCmd.Parameters.Add("@FabId", System.Data.SqlDbType.Int)
            prmTmp.Value = Val(lngFabId)
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch exp As Exception
            Throw
        Finally
            Call DisposeConnect()
        End Try
    End Function

   

#End Region
#Region "Yarn"
    ''' <summary>
    ''' Saves one yarn row through kYarnMstSave in a transaction. Unlike FabricMstSave, YarnID is
    ''' input only, so no id comes back. The result is Nothing on success, or the SqlException
    ''' message followed by "~".
    ''' </summary>
    <WebMethod(Description:="Yarn Master Save")> _
          Public Function YarnMstSave(ByVal xmlDoc As XmlDocument, ByVal strFilePathName As String) As String
        Dim SqlCmd As SqlCommand
        Dim prmTmp As New SqlParameter
        Dim lngErrCode As Long
        Dim ds As New DataSet
        ds = RetDataSet(xmlDoc)
        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            ' An empty DataSet commits nothing and returns Nothing, which is the same result as a
            ' successful save.
            If ds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                prmTmp = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "kYarnMstSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With


                ' Only the first row of tblYarnMst is sent; its YarnID goes through Val, so a
                ' blank value is sent as 0.
                Dim drwMst As DataRow = ds.Tables("tblYarnMst").Rows(0)
                prmTmp = SqlCmd.Parameters.Add("@YarnID", Val(drwMst.Item("YarnID")))
                prmTmp = SqlCmd.Parameters.Add("@TypeID", Val(drwMst.Item("TypeID")))
                prmTmp = SqlCmd.Parameters.Add("@ContentID", Val(drwMst.Item("ContentID")))
                prmTmp = SqlCmd.Parameters.Add("@CountID", Val(drwMst.Item("CountID")))
                prmTmp = SqlCmd.Parameters.Add("@YarnName", Trim(drwMst.Item("YarnName")))
                prmTmp = SqlCmd.Parameters.Add("@Color", Trim(drwMst.Item("Color")))
                prmTmp = SqlCmd.Parameters.Add("@Rate", Val(drwMst.Item("Rate")))
                prmTmp = SqlCmd.Parameters.Add("@OpStock", Val(drwMst.Item("OpStock")))
                prmTmp = SqlCmd.Parameters.Add("@StockQty", Trim(drwMst.Item("StockQty")))
                prmTmp = SqlCmd.Parameters.Add("@Active", Trim(drwMst.Item("Active")))
                prmTmp = SqlCmd.Parameters.Add("@Unit", Trim(drwMst.Item("Unit")))
                prmTmp = SqlCmd.Parameters.Add("@SecUnit", Trim(drwMst.Item("SecUnit")))
                prmTmp = SqlCmd.Parameters.Add("@ItemCode", Trim(drwMst.Item("ItemCode")))
                prmTmp = SqlCmd.Parameters.Add("@UserCode", Trim(drwMst.Item("UserCode")))
                ' OpType is passed straight through; this method does not branch on it, so the
                ' procedure alone decides between insert and update.
                prmTmp = SqlCmd.Parameters.Add("@OpType", Trim(drwMst.Item("OpType")))

                SqlCmd.ExecuteNonQuery()
                drwMst = Nothing

            End If

            sqlTran.Commit()
        Catch SqlExcep As SqlException
            sqlTran.Rollback()
            YarnMstSave = SqlExcep.Message & "~"
        Finally

            SqlCmd = Nothing
            prmTmp = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Returns one yarn's details as XML from kYarnMstDet, using the same fill-and-convert pattern
    ''' as the other Ret methods.
    ''' </summary>
    <WebMethod(Description:="Yarn Details To Get")> _
     Public Function YarnMstRet(ByVal lngYarnId As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim prmTmp As New SqlParameter
        Dim lngErrCode As Long
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlCmd = New SqlCommand
            prmTmp = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kYarnMstDet"
                .CommandType = CommandType.StoredProcedure
            End With
            prmTmp = SqlCmd.Parameters.Add("@YarnId", System.Data.SqlDbType.Int)
            prmTmp.Value = Val(lngYarnId)
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch exp As Exception
            Throw
        Finally
            Call DisposeConnect()
        End Try
    End Function

#End Region
#Region "user"
    ''' <summary>
    ''' Saves one user row through the rUser procedure. It converts the XML with cnvtToDs rather
    ''' than RetDataSet. It catches every Exception, not only SqlException, so a failure while
    ''' reading columns is also rolled back and returned as the bare message. Nothing means success.
    ''' </summary>
    <WebMethod(Description:="User Save")> _
    Public Function rUserSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim prmTmp As New SqlParameter
        Dim lngErrCode As Long
        Dim ds As New DataSet
        ds = cnvtToDs(xmlDoc)
        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If ds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                prmTmp = New SqlParameter

                With SqlCmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "rUser"
                    .Transaction = sqlTran
                End With

                ' Only the first row of tblUsermst is used.
                Dim drwMst As DataRow = ds.Tables("tblUsermst").Rows(0)
                prmTmp = SqlCmd.Parameters.Add("@Userid", Val(drwMst.Item("Userid")))
                prmTmp = SqlCmd.Parameters.Add("@UserCode", Trim(drwMst.Item("UserCode")))
                prmTmp = SqlCmd.Parameters.Add("@UserName", Trim(drwMst.Item("UserName")))
                ' Password and Mailpassword are trimmed like the other text fields, so leading and
                ' trailing spaces are not sent.
                prmTmp = SqlCmd.Parameters.Add("@Password", Trim(drwMst.Item("Password")))
                prmTmp = SqlCmd.Parameters.Add("@Dept", Trim(drwMst.Item("Dept")))
                prmTmp = SqlCmd.Parameters.Add("@Desg", Trim(drwMst.Item("Desg")))
                ' @EMailid is filled from the column named Mailid.
                prmTmp = SqlCmd.Parameters.Add("@EMailid", Trim(drwMst.Item("Mailid")))
                prmTmp = SqlCmd.Parameters.Add("@SamporPat", Trim(drwMst.Item("SamporPat")))
                prmTmp = SqlCmd.Parameters.Add("@Buylog", Val(drwMst.Item("Buylog")))
                prmTmp = SqlCmd.Parameters.Add("@AdvOpts", Val(drwMst.Item("AdvOpts")))
                prmTmp = SqlCmd.Parameters.Add("@Supr1UserId", Val(drwMst.Item("Supr1UserId")))
                prmTmp = SqlCmd.Parameters.Add("@Supr2UserId", Val(drwMst.Item("Supr2UserId")))
                prmTmp = SqlCmd.Parameters.Add("@Active", Trim(drwMst.Item("Active")))
                prmTmp = SqlCmd.Parameters.Add("@Mailpassword", Trim(drwMst.Item("Mailpassword")))
                ' DeptId and DesgId are sent as trimmed text, while the supervisor ids and
                ' LCRequstMailId go through Val as numbers.
                prmTmp = SqlCmd.Parameters.Add("@DeptId", Trim(drwMst.Item("DeptId")))
                prmTmp = SqlCmd.Parameters.Add("@DesgId", Trim(drwMst.Item("DesgId")))
                prmTmp = SqlCmd.Parameters.Add("@LCRequstActive", Trim(drwMst.Item("LCRequstActive")))
                prmTmp = SqlCmd.Parameters.Add("@LCRequstMailId", Val(drwMst.Item("LCRequstMailId")))
                prmTmp = SqlCmd.Parameters.Add("@Optype", Trim(drwMst.Item("Optype")))
                SqlCmd.ExecuteNonQuery()
                drwMst = Nothing

            End If
            ' Commit is reached only when the DataSet was empty or the procedure ran without
            ' error.
            sqlTran.Commit()
        Catch exp As Exception
            sqlTran.Rollback()
            rUserSave = exp.Message
        Finally
            sqlTran = Nothing
            prmTmp = Nothing
            SqlCmd = Nothing
           Call DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Returns one user's details as XML. It runs bUserDet for the given id, fills the DS field and
    ''' converts it with GetXMLDoc, and rethrows errors after disposing the connection.
    ''' </summary>
    <WebMethod(Description:="User Details To Get")> _
    Public Function UserRet(ByVal lngUserid As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim prmTmp As New SqlParameter
        Dim lngErrCode As Long
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlCmd = New SqlCommand
            prmTmp = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "bUserDet"
                .CommandType = CommandType.StoredProcedure
            End With
            prmTmp = SqlCmd.Parameters.Add("@Userid", System.Data.SqlDbType.Int)
            prmTmp.Value = Val(lngUserid)
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch exp As Exception
            Throw
        Finally
            Call DisposeConnect()
        End Try
    End Function
#End Region

#End Region
End Class
