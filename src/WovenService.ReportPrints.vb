Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports system
Imports System.Data
Imports system.Math
Imports System.Web
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Xml.Xsl
Imports System.Web.Mail
Imports System.Net.Sockets
Imports System.Net.Mail


Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Sampling"
    ''' <summary>
    ''' Runs the Bc_SampleDetailsRet stored procedure for one sample number and returns every result
    ''' set it produces, converted by GetXMLDoc into one XmlDocument. Most methods in this class
    ''' repeat the same sequence: reset the class-level DS, call MakeConnect, build a
    ''' stored-procedure command on SqlCon, fill DS through the class-level SqlDataAdap, call
    ''' DisposeConnect, then convert. DS and SqlDataAdap are class-level fields rather than locals,
    ''' so each call replaces whatever an earlier method left in them.
    ''' </summary>
    <WebMethod(Description:="Sampling ")> _
    Public Function SampleTranRetrieve(ByVal lngSampNo As Long) As XmlDocument
        Dim objspcm As SqlCommand, objparam, objparam1 As SqlParameter
        objparam = New SqlParameter
        objparam1 = New SqlParameter
        ' DS is replaced before the fill so that this result starts from an empty DataSet and
        ' tables from an earlier call are not merged into it.
        DS = New DataSet
        MakeConnect()
        Try
            objspcm = New SqlCommand
            objparam = New SqlParameter
            With objspcm
                .Connection = SqlCon
                .CommandText = "Bc_SampleDetailsRet"
                .CommandType = CommandType.StoredProcedure
            End With

            ' Val turns the Long into a Double, so the value goes through the Object overload of
            ' Parameters.Add and its SQL type is inferred from a Double. For example, sample
            ' number 1045 is sent as the floating-point value 1045.
            objparam = objspcm.Parameters.Add("@SampNo", Val(lngSampNo))
            SqlDataAdap = New SqlDataAdapter(objspcm)
            ' No table name is given, so Fill adds one DataTable for each result set the procedure
            ' returns, named Table, Table1 and so on.
            SqlDataAdap.Fill(DS)
            ' The connection is released before the XML conversion, which needs only the DataSet
            ' that has already been filled.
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

#Region "Sampling Cut Slip "
    <WebMethod(Description:="SamplingCutSlip ")> _
    Public Function SampleCutSlipTranRetrieve(ByVal lngSampCutSlipId As Long) As XmlDocument
        Dim objspcm As SqlCommand, objparam, objparam1 As SqlParameter
        objparam = New SqlParameter
        objparam1 = New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            objspcm = New SqlCommand
            objparam = New SqlParameter
            With objspcm
                .Connection = SqlCon
                .CommandText = "SP_SampleCutSlipDetailsRet"
                .CommandType = CommandType.StoredProcedure
            End With
            objparam = objspcm.Parameters.Add("@SCutSlipId", Val(lngSampCutSlipId))
            SqlDataAdap = New SqlDataAdapter(objspcm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception

        End Try
    End Function

#End Region

#Region "Sampling Dispatch "
    <WebMethod(Description:="SamplingDispatch ")> _
    Public Function SampleDispatchTranRetrieve(ByVal lngSampDispatchId As Long) As XmlDocument
        Dim objspcm As SqlCommand, objparam, objparam1 As SqlParameter
        objparam = New SqlParameter
        objparam1 = New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            objspcm = New SqlCommand
            objparam = New SqlParameter
            With objspcm
                .Connection = SqlCon
                .CommandText = "SP_SampleDispatchDetailsRet"
                .CommandType = CommandType.StoredProcedure
            End With
            objparam = objspcm.Parameters.Add("@DispatchId", Val(lngSampDispatchId))
            SqlDataAdap = New SqlDataAdapter(objspcm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception

        End Try
    End Function

#End Region

#Region "PreCosting"

    ''' <summary>
    ''' Prints a pre-costing sheet. The amendment number both chooses the stored procedure and is
    ''' passed to it as a parameter.
    ''' </summary>
    <WebMethod(Description:="PreCosting ")> _
Public Function PreCostingPrinting(ByVal lngCostNo As Long, ByVal lngAmendNo As Long) As XmlDocument
        Dim objspcm As SqlCommand, objparam, objparam1 As SqlParameter
        objparam = New SqlParameter
        objparam1 = New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            objspcm = New SqlCommand
            objparam = New SqlParameter
            With objspcm
                .Connection = SqlCon
                ' An amendment number of 0 selects the base procedure. Cost 120 with amend 0 runs
                ' PreCostingPrint, while cost 120 with amend 3 runs PreCostingPrintAmend. Any
                ' non-zero value, including a negative one, selects the Amend procedure.
                If lngAmendNo = 0 Then
                    .CommandText = "PreCostingPrint"
                Else
                    .CommandText = "PreCostingPrintAmend"
                End If
                .CommandType = CommandType.StoredProcedure
            End With
            objparam = objspcm.Parameters.Add("@CostNo", Val(lngCostNo))
            ' @AmendNo is added for both procedures, so each must accept that parameter even when
            ' its value is 0.
            objparam = objspcm.Parameters.Add("@AmendNo", Val(lngAmendNo))
            SqlDataAdap = New SqlDataAdapter(objspcm)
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
#Region "FactoryCosting"

    ''' <summary>
    ''' Uses the same branching as PreCostingPrinting, switching between FactoryCostingPrint and
    ''' FactoryCostingPrintAmend according to whether the amendment number is zero.
    ''' </summary>
    <WebMethod(Description:="Factory Costing ")> _
Public Function FactoryCostPrinting(ByVal lngCostNo As Long, ByVal lngAmendNo As Long) As XmlDocument
        Dim objspcm As SqlCommand, objparam, objparam1 As SqlParameter
        objparam = New SqlParameter
        objparam1 = New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            objspcm = New SqlCommand
            objparam = New SqlParameter
            With objspcm
                .Connection = SqlCon
                If lngAmendNo = 0 Then
                    .CommandText = "FactoryCostingPrint"
                Else
                    .CommandText = "FactoryCostingPrintAmend"
                End If
                .CommandType = CommandType.StoredProcedure
            End With
            objparam = objspcm.Parameters.Add("@CostNo", Val(lngCostNo))
            objparam = objspcm.Parameters.Add("@AmendNo", Val(lngAmendNo))
            SqlDataAdap = New SqlDataAdapter(objspcm)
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
#Region "Quasanix FactoryCosting"

    ''' <summary>
    ''' Repeats the factory costing flow against the Quasanix_ prefixed procedures, with the same
    ''' zero versus non-zero amendment rule.
    ''' </summary>
    <WebMethod(Description:="Quasanix Factory Costing ")> _
Public Function QuasanixFactoryCostPrinting(ByVal lngCostNo As Long, ByVal lngAmendNo As Long) As XmlDocument
        Dim objspcm As SqlCommand, objparam, objparam1 As SqlParameter
        objparam = New SqlParameter
        objparam1 = New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            objspcm = New SqlCommand
            objparam = New SqlParameter
            With objspcm
                .Connection = SqlCon
                If lngAmendNo = 0 Then
                    .CommandText = "Quasanix_FactoryCostingPrint"
                Else
                    .CommandText = "Quasanix_FactoryCostingPrintAmend"
                End If
                .CommandType = CommandType.StoredProcedure
            End With
            objparam = objspcm.Parameters.Add("@CostNo", Val(lngCostNo))
            objparam = objspcm.Parameters.Add("@AmendNo", Val(lngAmendNo))
            SqlDataAdap = New SqlDataAdapter(objspcm)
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

#Region "Company Logo Retrival"
    ''' <summary>
    ''' Reads one stored image row by id and returns the DataSet itself rather than XML, so the row
    ''' travels in the DataSet's own serialized form in a table named tblImageMst instead of passing
    ''' through GetXMLDoc.
    ''' </summary>
    <WebMethod(Description:="Company Logo Retrive")> _
    Public Function VImageRetrive(ByVal ImageId As Integer) As DataSet
        Dim objCmd As SqlCommand
        Dim ImageBytes() As Byte
        Dim objDa As SqlDataAdapter
        Dim objDs As DataSet
        MakeConnect()
        Try
            objDs = New DataSet
            ' The id is an Integer, so the query text holds only its decimal digits; for example,
            ' ImageId 7 gives "where ImageId=7". When no row matches, the result is an empty
            ' tblImageMst table, not Nothing.
            Dim StrQryStr As String = "select ImageId,ImageData from TblImageMst where ImageId=" & ImageId.ToString
            objCmd = New SqlCommand(StrQryStr, SqlCon)
            objDa = New SqlDataAdapter(objCmd)
            objDa.Fill(objDs, "tblImageMst")
            DisposeConnect()
            Return objDs
        Catch ex As Exception
            DisposeConnect()
            Return Nothing
        End Try
    End Function
#End Region

#Region "Order Sheet"
    ''' <summary>
    ''' Returns the order sheet for one order number through the OrderSheetF4 procedure, using the
    ''' same fill and convert sequence.
    ''' </summary>
    <WebMethod(Description:="Order Sheet")> _
Public Function OrderSheetPrinting(ByVal LngIpono As Long) As XmlDocument
        Dim objspcm As SqlCommand, objparam, objparam1 As SqlParameter
        objparam = New SqlParameter
        objparam1 = New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            objspcm = New SqlCommand
            objparam = New SqlParameter
            With objspcm
                .Connection = SqlCon
                .CommandText = "OrderSheetF4"
                .CommandType = CommandType.StoredProcedure
            End With
            objparam = objspcm.Parameters.Add("@Ipono", Val(LngIpono))
            SqlDataAdap = New SqlDataAdapter(objspcm)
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
#Region "Sampling Photo Retrive"
    <WebMethod(Description:="Sampling Photo Retrive")> _
    Public Function ImagePrint(ByVal lngCostno As Integer) As DataSet
        Dim objspcm As SqlCommand, objparam, objparam1 As SqlParameter
        objparam = New SqlParameter
        objparam1 = New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            objspcm = New SqlCommand
            objparam = New SqlParameter
            With objspcm
                .Connection = SqlCon
                .CommandText = "SH_LoadPicture"
                .CommandType = CommandType.StoredProcedure
                ' Binds the command to the class-level sqlTran field. BSpecialTermSave begins that
                ' transaction and later sets the field to Nothing; when the field is Nothing, this
                ' command runs outside any transaction.
                .Transaction = sqlTran
            End With
            objparam = objspcm.Parameters.Add("@IpoNo", Val(lngCostno))
            SqlDataAdap = New SqlDataAdapter(objspcm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Return DS
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

#End Region

#Region "Sampling Crystal Print "
    ''' <summary>
    ''' Fetches sampling print data through SamplingPrint for one sample number and converts it to
    ''' XML in the same way as SampleTranRetrieve.
    ''' </summary>
    <WebMethod(Description:="Sampling ")> _
   Public Function SampleCrystalPrint(ByVal lngSampNo As Long) As XmlDocument
        Dim objspcm As SqlCommand, objparam, objparam1 As SqlParameter
        objparam = New SqlParameter
        objparam1 = New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            objspcm = New SqlCommand
            objparam = New SqlParameter
            With objspcm
                .Connection = SqlCon
                .CommandText = "SamplingPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            objparam = objspcm.Parameters.Add("@SampNo", Val(lngSampNo))
            SqlDataAdap = New SqlDataAdapter(objspcm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception
        End Try
    End Function
#End Region

#Region "Sample Image Retrive"
    ' Function For Image Retriving Begin 
    <WebMethod(Description:="Sample Image Retrive")> _
    Public Function BSampleImage(ByVal SampNo As Integer) As DataSet
        Dim objCmd As SqlCommand
        Dim ImageBytes() As Byte
        Dim objDa As SqlDataAdapter
        Dim objDs As DataSet
        MakeConnect()
        Try
            objDs = New DataSet
            ' Selects only the SamplePict column of the sample header. The Integer sample number
            ' is placed in the query text as digits, so 15 gives "SampNo=15", and the result table
            ' is named ImageMst.
            Dim StrQryStr As String = "select SamplePict from tblSampleHdr Where SampNo=" & SampNo.ToString
            objCmd = New SqlCommand(StrQryStr, SqlCon)
            objDa = New SqlDataAdapter(objCmd)
            objDa.Fill(objDs, "ImageMst")
            DisposeConnect()
            Return objDs
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ' Function for Image Retriving End
#End Region

#Region "Booked Order Print"
    <WebMethod(Description:="Booked Order Report ")> _
    Public Function BookedOrderPrint(ByVal StrProcName As String, ByVal Field As String, ByVal Cond As String, ByVal OrderBy As String) As XmlDocument
        Dim objCmd As SqlCommand, objParam As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            objCmd = New SqlCommand
            objParam = New SqlParameter
            With objCmd
                .Connection = SqlCon
                .CommandText = StrProcName
                .CommandType = CommandType.StoredProcedure
            End With
            ' Trim removes leading and trailing spaces, so an input of "  Qty " reaches the
            ' procedure as "Qty".
            objParam = objCmd.Parameters.Add("@Field", Trim(Field))
            objParam = objCmd.Parameters.Add("@Cond", Trim(Cond))
            objParam = objCmd.Parameters.Add("@OrderBy", Trim(OrderBy))
            SqlDataAdap = New SqlDataAdapter(objCmd)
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

#Region "To Retrieve TA Status Login "
    ''' <summary>
    ''' Runs a procedure named by the caller with a user id and a status, and returns the result as
    ''' XML. Its DataSet, named Details, and its adapter are local, not the class-level DS and
    ''' SqlDataAdap.
    ''' </summary>
    <WebMethod(Description:="To Retrieve TAStatus Login ")> _
    Public Function FillDatasetFromProcedureForTAStatusLogin(ByVal StrProcName As String, ByVal IntUserId As Integer, ByVal StrStatus As String) As XmlDocument
        Dim dsDetails As New DataSet("Details")
        Dim xmlDoc As XmlDocument
        Dim selCMD As SqlCommand
        Dim Da As New SqlDataAdapter
        selCMD = New SqlCommand
        Dim lParam As New SqlParameter

        Try
            MakeConnect()
            With selCMD
                .Connection = SqlCon
                .CommandText = StrProcName
                .CommandType = CommandType.StoredProcedure
            End With
            ' @UserID goes through Val like the numeric keys elsewhere and so becomes a Double,
            ' while @Status is sent as trimmed text.
            lParam = selCMD.Parameters.Add("@UserID", Val(IntUserId))
            lParam = selCMD.Parameters.Add("@Status", Trim(StrStatus))
            Da.SelectCommand = selCMD
            Da.Fill(dsDetails)
            xmlDoc = New XmlDocument
            xmlDoc = GetXMLDoc(dsDetails)
        Catch sqlExp As SqlException
            Debug.Write(sqlExp.Message)
            Throw
        Finally
            DisposeConnect()
        End Try
        ' The return follows the Try block, so it is reached only when the fill and the conversion
        ' both succeed; every failure path leaves by an exception.
        Return xmlDoc
    End Function
#End Region

#Region "T & A Template Print"
    <WebMethod(Description:="T & A Template Print")> _
    Public Function vGetTATemplatePrint(ByVal StrDays As String) As XmlDocument
        Dim objCmd As SqlCommand
        Dim objParam As New SqlParameter
        DS = New DataSet
        objCmd = New SqlCommand
        objParam = New SqlParameter
        MakeConnect()
        Try
            With objCmd
                .Connection = SqlCon
                .CommandText = "vGetTATemplate"
                .CommandType = CommandType.StoredProcedure
            End With
            objParam = objCmd.Parameters.Add("@TADays", Trim(StrDays))
            SqlDataAdap = New SqlDataAdapter(objCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception

        End Try
    End Function
#End Region

#Region "Order Sheet"
    ''' <summary>
    ''' Returns fabric requirement data for one order number through BFabricReq, using the same fill
    ''' and convert sequence as OrderSheetPrinting.
    ''' </summary>
    <WebMethod(Description:="Order Sheet")> _
Public Function FabricReqPrinting(ByVal LngIpono As Long) As XmlDocument
        Dim objspcm As SqlCommand, objparam, objparam1 As SqlParameter
        objparam = New SqlParameter
        objparam1 = New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            objspcm = New SqlCommand
            objparam = New SqlParameter
            With objspcm
                .Connection = SqlCon
                .CommandText = "BFabricReq"
                .CommandType = CommandType.StoredProcedure
            End With
            objparam = objspcm.Parameters.Add("@Ipono", Val(LngIpono))
            SqlDataAdap = New SqlDataAdapter(objspcm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception

        End Try
    End Function
#End Region
#Region "Trim"
    ''' <summary>
    ''' Returns trim requirement data for one order number through BTrimReq, mirroring
    ''' FabricReqPrinting.
    ''' </summary>
    <WebMethod(Description:="Trim")> _
Public Function TrimReqPrinting(ByVal LngIpono As Long) As XmlDocument
        Dim objspcm As SqlCommand, objparam, objparam1 As SqlParameter
        objparam = New SqlParameter
        objparam1 = New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            objspcm = New SqlCommand
            objparam = New SqlParameter
            With objspcm
                .Connection = SqlCon
                .CommandText = "BTrimReq"
                .CommandType = CommandType.StoredProcedure
            End With
            objparam = objspcm.Parameters.Add("@Ipono", Val(LngIpono))
            SqlDataAdap = New SqlDataAdapter(objspcm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception

        End Try
    End Function
#End Region

    <WebMethod(Description:="Booked Order Report ")> _
    Public Function WorkOrderPrint(ByVal StrProcName As String, ByVal StrWONO As String, ByVal StrType As String, ByVal StrStatus As String) As XmlDocument
        Dim objCmd As SqlCommand, objParam As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            objCmd = New SqlCommand
            objParam = New SqlParameter
            With objCmd
                .Connection = SqlCon
                .CommandText = StrProcName
                .CommandType = CommandType.StoredProcedure
            End With
            objParam = objCmd.Parameters.Add("@Wono", Trim(StrWONO))
            objParam = objCmd.Parameters.Add("@Type", Trim(StrType))
            objParam = objCmd.Parameters.Add("@Status", Trim(StrStatus))
            SqlDataAdap = New SqlDataAdapter(objCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception

        End Try
    End Function

#Region "Factory Order Sheet print"
    ''' <summary>
    ''' Returns the factory order sheet as a DataSet rather than XML, keyed by both an order number
    ''' and a work order number.
    ''' </summary>
    <WebMethod(Description:="Factory Order Sheet print")> _
    Public Function FactoryOrderSheetReteriveForPrint(ByVal lngIpono As Long, ByVal lngWono As Long) As DataSet
        Dim objspcm As SqlCommand, objparam, objparam1 As SqlParameter
        objparam = New SqlParameter
        objparam1 = New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            objspcm = New SqlCommand
            objparam = New SqlParameter
            With objspcm
                .Connection = SqlCon
                .CommandText = "FactoryOrderSheet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' These parameter names are given without the @ prefix used elsewhere in this class.
            ' Both values go through Val and are sent as Doubles.
            objparam = objspcm.Parameters.Add("Ipono", Val(lngIpono))
            objparam = objspcm.Parameters.Add("Wono", Val(lngWono))
            SqlDataAdap = New SqlDataAdapter(objspcm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Return DS
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
#End Region

#Region "Special Term Save"
    ''' <summary>
    ''' Saves a batch of special terms received as XML. RetDataSet turns the document back into a
    ''' DataSet, and each row of its tblSizeMst table is sent to the BSpecialTermSave procedure
    ''' within one transaction, so on a SqlException none of the rows remain applied. The function
    ''' returns Nothing on success and the database error message after a rollback.
    ''' </summary>
    <WebMethod(Description:="Special Term Save")> _
    Public Function BSpecialTermSave(ByVal xmlDoc As XmlDocument) As String
        Dim objCmd As SqlCommand
        Dim objParam As New SqlParameter
        Dim i As Long
        Dim DsSpecialTerm As New DataSet

        ' The XML is converted before MakeConnect is called, so a conversion failure happens
        ' before any connection or transaction exists.
        DsSpecialTerm = RetDataSet(xmlDoc)

        Try
            MakeConnect()
            ' The transaction is kept in the class-level sqlTran field, so any other method that
            ' reads that field while this save is running sees it.
            sqlTran = SqlCon.BeginTransaction
            ' The converted DataSet must contain a table named tblSizeMst. When that table has
            ' zero rows, the transaction is opened and committed without running any command.
            If DsSpecialTerm.Tables("tblSizeMst").Rows.Count <> 0 Then
                With DsSpecialTerm.Tables("tblSizeMst")
                    For i = 0 To .Rows.Count - 1
                        objCmd = New SqlCommand
                        objParam = New SqlParameter
                        objCmd.Connection = SqlCon
                        objCmd.CommandText = "BSpecialTermSave"
                        objCmd.CommandType = CommandType.StoredProcedure
                        ' Each command joins the same transaction. SqlClient will not execute a
                        ' command on a connection with a pending local transaction unless the
                        ' command's Transaction is set to it.
                        objCmd.Transaction = sqlTran
                        objParam = objCmd.Parameters.Add("@CompanyId", Val(.Rows(i).Item("CompanyId")))
                        objParam = objCmd.Parameters.Add("@PITermsDesc", Trim(.Rows(i).Item("PITermsDesc")))
                        objParam = objCmd.Parameters.Add("@Slno", Val(.Rows(i).Item("Slno")))
                        ' OpType is passed to the procedure with only trimming, so the procedure
                        ' decides what each row means. Rows run in table order, so index 0 is sent
                        ' before index 1.
                        objParam = objCmd.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                        objCmd.ExecuteNonQuery()
                    Next
                End With
            End If
            ' Commit is reached only after every row has executed. A SqlException from any row
            ' jumps to the rollback below, which discards the rows already sent.
            sqlTran.Commit()

        Catch ex As SqlException
            sqlTran.Rollback()
            Return ex.Message
        Finally
            ' Clearing sqlTran here means that later methods reading the field, such as
            ' ImagePrint, no longer see this finished transaction.
            objParam = Nothing
            sqlTran = Nothing
            objParam = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region


End Class
