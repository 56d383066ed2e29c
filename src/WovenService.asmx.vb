Imports System.Web.Services
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.EventArgs
Imports System.Object


<System.Web.Services.WebService(Namespace:="http://tempuri.org/Callavel.Quasanix.Dotnet.WebService/WovenService")>
Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Public command field that the methods shown here leave alone: each builds its own command,
    ''' and rSeasonDel, rStylishDel, rSampleTypeDel, rTypeSave, rTypeDel and rDivisionSave each
    ''' declare a local SqlCmd that shadows it.
    ''' </summary>
    Public SqlCmd As SqlCommand

    ''' <summary>
    ''' Opens a new connection in the class-level SqlCon from the ConnectionString app setting. Each
    ''' call replaces SqlCon with a fresh connection, so every call is paired with DisposeConnect
    ''' before the next MakeConnect.
    ''' </summary>
    Public Sub MakeConnect()
        SqlCon = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("ConnectionString"))
        SqlCon.Open()
    End Sub

    ''' <summary>
    ''' Closes SqlCon and clears it, swallowing any exception. A second call finds SqlCon already
    ''' Nothing, and the resulting error is ignored, so error paths can call it again after a
    ''' success path already has.
    ''' </summary>
    Public Sub DisposeConnect()
        Try
            SqlCon.Close()
            SqlCon = Nothing
        Catch Ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns the adapter MAC address without colons, the literal "sys" when the connection's data
    ''' source is named sys, or the exception text on failure. Callers therefore get a string in
    ''' every case and must tell an error from an address by its content.
    ''' </summary>
    <WebMethod(Description:="MAC Address")> _
    Public Function FindMACAddress()
        Try
            Dim retMACAddress As String
            Dim objMgmt As Management.ManagementObject
            Dim objSearch As Management.ManagementObjectSearcher
            Dim objCollection As Management.ManagementObjectCollection

            Dim strDescription As String = ""
            Dim Str As String = "sys"
            ' The WMI query is limited to adapters with IP enabled, so disabled or unbound
            ' adapters never appear in the collection.
            Dim strQuery As String = "SELECT * FROM Win32_NetworkAdapterConfiguration WHERE " & _
                                     "IPEnabled = True"

            objSearch = New Management.ManagementObjectSearcher(strQuery)

            objCollection = objSearch.Get

            ' Each matching adapter overwrites the result, so with several non-WAN adapters the
            ' last one enumerated wins. Adapters whose description contains WAN in any letter case
            ' are skipped, and colons are removed, so six colon-separated hex pairs become one
            ' 12-character string.
            For Each objMgmt In objCollection
                strDescription = objMgmt("Description").ToString
                If InStr(strDescription.ToUpper, "WAN") = 0 Then
                    retMACAddress = objMgmt("MacAddress").ToString.Replace(":", "")
                End If
            Next

            ' The connection is opened only to read its DataSource; no command runs on it.
            MakeConnect()
            ' Both sides are lower-cased, so a DataSource of "SYS" or "Sys" also matches and
            ' replaces the MAC result with "sys".
            If LCase(Str) = LCase(SqlCon.DataSource) Then
                retMACAddress = "sys"
            End If
            DisposeConnect()
            Return retMACAddress
        Catch ex As Exception
            ' Errors raised before MakeConnect also land here; DisposeConnect tolerates an
            ' unopened or cleared connection because it swallows its own exceptions.
            DisposeConnect()
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs vGetTATemplate with the trimmed day string and returns the filled DataSet converted by
    ''' GetXMLDoc. Unlike TATemplateSave, failures are rethrown to the caller rather than returned
    ''' as text.
    ''' </summary>
    <System.Web.Services.WebMethod(Description:="TA Details to Get")> _
    Public Function TATemplateRet(ByVal StrDays As String) As XmlDocument

        Dim TaCmd As SqlCommand
        Dim Sqlpara As SqlParameter = New SqlParameter
        ' Resets the class-level DS on each call so that tables from an earlier fill on this
        ' instance are not carried into the result.
        DS = New DataSet()
        Dim i As Long

        MakeConnect()
        Try
            TaCmd = New SqlCommand
            Sqlpara = New SqlParameter
            With TaCmd
                .Connection = SqlCon
                .CommandText = "vGetTATemplate"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Leading and trailing spaces in StrDays are removed before the value reaches @TADays.
            Sqlpara = TaCmd.Parameters.Add(New SqlParameter("@TADays", Trim(StrDays)))
            SqlDataAdap = New SqlDataAdapter(TaCmd)
            ' Fill runs on the already open SqlCon and leaves it open, which is why DisposeConnect
            ' follows explicitly.
            SqlDataAdap.Fill(DS)

            ' The connection is closed before conversion, so GetXMLDoc works only on the in-memory
            ' DataSet.
            DisposeConnect()

            Dim XmlDoc As New XmlDocument

            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc

        Catch ex As Exception
            DisposeConnect()
            ' Throw without an argument rethrows the same exception with its original stack trace.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Passes Data, StrDays and StrMode unchanged to vSaveTATemplates. It returns an empty string
    ''' on success and the exception message on any failure, so callers test for "".
    ''' </summary>
    <WebMethod()> _
    Public Function TATemplateSave(ByVal Data As String, ByVal StrDays As String, ByVal StrMode As String) As String

        Dim TaCmd As SqlCommand = New SqlCommand
        Dim SqlPara As SqlParameter = New SqlParameter

        Try
            MakeConnect()
            With TaCmd
                .Connection = SqlCon
                .CommandText = "vSaveTATemplates"
                .CommandType = CommandType.StoredProcedure
            End With

            ' Data is sent as a single string parameter, and here StrDays is not trimmed, unlike
            ' in TATemplateRet.
            TaCmd.Parameters.Add(New SqlParameter("@HeaderDoc", Data))
            TaCmd.Parameters.Add(New SqlParameter("@TADays", StrDays))
            TaCmd.Parameters.Add(New SqlParameter("@Mode", StrMode))

            TaCmd.Connection = SqlCon
            TaCmd.ExecuteNonQuery()
            DisposeConnect()
        Catch ex As Exception
            DisposeConnect()
            Return ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Builds a DataSet named WorkOrderDs with three tables: Details, tblSizeDtl and WoValidation.
    ''' One connection is opened at the start, stays open across all the helper calls and is closed
    ''' in Finally whether the build succeeds or throws.
    ''' </summary>
    <WebMethod(Description:="Retrieve of Work Order Details For New Cut Slip")> _
    Public Function WorkOrderRet_CutSlip(ByVal lngWoNo As Long, ByVal lngOrderId As Long, ByVal CutSlipNo As Integer) As XmlDocument

        Try
            Dim i As Long
            Dim ii As Integer

            Dim DT As New DataTable
            Dim drRow As DataRow
            Dim dtTable As New DataTable
            Dim dtColorTable As New DataTable
            Dim drDetailRow As DataRow
            Dim drSub As DataRow

            Dim dtSizeTable As New DataTable
            Dim woDs As New DataSet()
            woDs.DataSetName = "WorkOrderDs"


            MakeConnect()
            ' dtColorTable holds the distinct sizes of the order. Its row count sets how many size
            ' columns are filled per row and how many tblSizeDtl rows are written.
            dtColorTable = GetDistinctSize(lngOrderId)
            ' The loop below writes size quantities starting at column index 8 of this table, so
            ' eight columns come before the first size column.
            dtTable = CreateSizeWiseDataTable(lngOrderId, True)

            ' Holds one row per color of the work order; each color yields three rows in Details.
            DT = GetColorRet(lngOrderId, lngWoNo, "Y", "Normal")

            ' For each color, three rows are added in this order: a "T" row with ordered
            ' quantities, a detail row typed from the color row with entered quantities and the
            ' trimmed color name, and a "B" row with balance quantities. For example, 2 colors and
            ' 3 sizes give 6 Details rows, each with columns 8, 9 and 10 filled.
            For i = 0 To DT.Rows.Count - 1

                drRow = dtTable.NewRow()
                drDetailRow = dtTable.NewRow()
                drSub = dtTable.NewRow()

                drRow("Type") = "T"
                drDetailRow("Type") = DT.Rows(i)("Type")
                drSub("Type") = "B"

                drRow("Color") = ""
                drDetailRow("Color") = Trim(DT.Rows(i)("Color"))
                drSub("Color") = ""

                ' A CutSlipNo of 0 fetches sizes in mode "Y" with slip 0; any other number fetches
                ' them in mode "R" for that slip.
                If Val(CutSlipNo) = 0 Then
                    dtSizeTable = GetSizeWiseRet(lngOrderId, DT.Rows(i)("ColorId"), lngWoNo, "Y", 0)
                Else
                    dtSizeTable = GetSizeWiseRet(lngOrderId, DT.Rows(i)("ColorId"), lngWoNo, "R", CutSlipNo)
                End If

                ' dtSizeTable is read with the same index ii as dtColorTable, so it must have at
                ' least as many rows, in the same size order, as there are distinct sizes; fewer
                ' rows raise an index error.
                For ii = 0 To dtColorTable.Rows.Count - 1
                    drRow(ii + 8) = Val(dtSizeTable.Rows(ii)("OrderQty"))
                    drDetailRow(ii + 8) = Val(dtSizeTable.Rows(ii)("EnterQty"))
                    drSub(ii + 8) = Val(dtSizeTable.Rows(ii)("BalQty"))
                Next

                dtTable.Rows.Add(drRow)
                dtTable.Rows.Add(drDetailRow)
                dtTable.Rows.Add(drSub)

            Next

            dtTable.TableName = "Details"
            woDs.Tables.Add(dtTable)

            ' tblSizeDtl lists each distinct size once, with the size name trimmed and its serial
            ' number converted by Val into the Int64 column.
            Dim dtSizeDtl As New DataTable("tblSizeDtl")
            dtSizeDtl.Columns.Add("ASize", System.Type.GetType("System.String"))
            dtSizeDtl.Columns.Add("SizeSlNo", System.Type.GetType("System.Int64"))
            Dim dr As DataRow

            For i = 0 To dtColorTable.Rows.Count - 1
                dr = dtSizeDtl.NewRow
                dr("ASize") = Trim(dtColorTable.Rows(i)("ASize"))
                dr("SizeSlNo") = Val(dtColorTable.Rows(i)("SizeSlNo"))
                dtSizeDtl.Rows.Add(dr)
            Next
            woDs.Tables.Add(dtSizeDtl)

            Dim dtWoValidation As New DataTable

            dtWoValidation = WoValidation(lngWoNo)

            Dim dtValTable As DataTable
            dtValTable = New DataTable()
            ' Copy yields a table that belongs to no DataSet, which Tables.Add requires, and lets
            ' it be renamed WoValidation without changing the table returned by WoValidation.
            dtValTable = dtWoValidation.Copy
            dtValTable.TableName = "WoValidation"
            woDs.Tables.Add(dtValTable)

            Return GetXMLDoc(woDs)

        Catch ex As Exception
            Dim StrVal As String
            ' The message is only read into a local; Throw then rethrows the original exception,
            ' and Finally still closes the connection.
            StrVal = ex.Message
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function

#Region " Web Services Designer Generated Code "

    ''' <summary>
    ''' InitializeComponent must run here so that components exists when Dispose checks it.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    ''' <summary>
    ''' Disposes the designer container only when disposing is True, then lets the base WebService
    ''' release its own resources.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Returns the last-modified date of the update executable, with the path resolved by
    ''' Server.MapPath relative to the current request. If the file or path cannot be read it
    ''' returns the exception message instead, so the result is either a Date or a String.
    ''' </summary>
    <WebMethod(Description:="Get Updated Exe Date")> _
    Public Function GetUpdatedExeDate()
        Try
            Return FileDateTime(Server.MapPath("TargetUpdate/BMS-3.0.exe"))
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns StrText converted to upper case by UCase.
    ''' </summary>
    <WebMethod(Description:="Upper To Lower")> _
    Public Function GetString(ByVal StrText As String) As String

        Return UCase(StrText)

    End Function

#Region "Season WebService"

    ''' <summary>
    ''' Reads row 0 of tblSeasonMst from the DataSet built by RetDataSet and passes Season, SeasonId
    ''' and OpType to rSeasonSave inside one transaction. Only a SqlException is turned into a
    ''' returned message; other exceptions propagate after Finally closes the connection.
    ''' </summary>
    <WebMethod(Description:="Season Save")> _
    Public Function rSeasonSave(ByVal xmlDoc As XmlDocument) As String
        Dim saveCmd As SqlCommand
        Dim sqlParam As SqlParameter = New SqlParameter
        Dim i As Long

        Dim DS As DataSet = New DataSet
        ' RetDataSet runs before the Try, so a failure converting the XML reaches the caller
        ' directly, before any connection is opened.
        DS = RetDataSet(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            ' With no tables, the transaction is committed with nothing executed. With tables
            ' present, tblSeasonMst must exist and have a row, or an exception other than
            ' SqlException escapes.
            If DS.Tables.Count <> 0 Then
                saveCmd = New SqlCommand
                sqlParam = New SqlParameter
                With saveCmd
                    .Connection = SqlCon
                    .CommandText = "rSeasonSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                With DS.Tables("tblSeasonMst").Rows(0)
                    ' Only the first row is used. Val turns SeasonId into a number, so "12" is
                    ' sent as 12 and a blank id as 0.
                    sqlParam = saveCmd.Parameters.Add(New SqlParameter("@Season", Trim(.Item("Season"))))
                    sqlParam = saveCmd.Parameters.Add(New SqlParameter("@SeasonId", Val(.Item("SeasonId"))))
                    sqlParam = saveCmd.Parameters.Add(New SqlParameter("@OpType", Trim(.Item("OpType"))))

                    saveCmd.ExecuteNonQuery()
                End With
            End If

            ' Commits only after the procedure returns without error; a SqlException from it skips
            ' this line and rolls back below.
            sqlTran.Commit()

        Catch sqlExec As SqlException
            sqlTran.Rollback()
            ' The database error text becomes the return value, so callers must inspect the
            ' returned string.
            Return sqlExec.Message
        Finally
            ' Clearing the shared sqlTran here means the next call starts without a transaction
            ' left over from this one.
            saveCmd = Nothing
            sqlTran = Nothing
            sqlParam = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one season by id through rSeasonDel in its own transaction and returns the message
    ''' of any SqlException.
    ''' </summary>
    <WebMethod(Description:="Season Delete")> _
    Public Function rSeasonDel(ByVal intSeasonId As Integer) As String

        Dim SqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim i As Integer
        Dim delTran As SqlTransaction

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            SqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rSeasonDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            ' Val of an Integer yields a Double of the same value, so the parameter's type is
            ' inferred from a Double rather than an Integer.
            sqlParam = SqlCmd.Parameters.Add(New SqlParameter("@SeasonId", Val(intSeasonId)))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)

            SqlCmd.ExecuteNonQuery()

            sqlTran.Commit()

        Catch sqlExec As SqlException
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            sqlTran = Nothing
            sqlParam = Nothing
            SqlCmd = Nothing
            DisposeConnect()
        End Try

    End Function
#End Region

#Region "Stylish WebService"
    ''' <summary>
    ''' Follows the same flow as rSeasonSave, using row 0 of tblStylishMst and bStylishSave with
    ''' StylishDesc, StylishId and OpType.
    ''' </summary>
    <WebMethod(Description:="Stylish Save")> _
    Public Function rStylishSave(ByVal xmlDoc As XmlDocument) As String
        Dim saveCmd As SqlCommand
        Dim sqlParam As SqlParameter = New SqlParameter
        Dim i As Long

        Dim DS As DataSet = New DataSet
        DS = RetDataSet(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            If DS.Tables.Count <> 0 Then
                saveCmd = New SqlCommand
                sqlParam = New SqlParameter
                With saveCmd
                    .Connection = SqlCon
                    .CommandText = "bStylishSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                With DS.Tables("tblStylishMst").Rows(0)
                    sqlParam = saveCmd.Parameters.Add(New SqlParameter("@StylishDesc", Trim(.Item("StylishDesc"))))
                    sqlParam = saveCmd.Parameters.Add(New SqlParameter("@StylishId", Val(.Item("StylishId"))))
                    sqlParam = saveCmd.Parameters.Add(New SqlParameter("@OpType", Trim(.Item("OpType"))))

                    saveCmd.ExecuteNonQuery()
                End With
            End If

            sqlTran.Commit()

        Catch sqlExec As SqlException
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            saveCmd = Nothing
            sqlTran = Nothing
            sqlParam = Nothing
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Stylish Delete")> _
    Public Function rStylishDel(ByVal intSeasonId As Integer) As String

        Dim SqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim i As Integer
        Dim delTran As SqlTransaction

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            SqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "bStylishDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            sqlParam = SqlCmd.Parameters.Add(New SqlParameter("@StylishId", Val(intSeasonId)))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)

            SqlCmd.ExecuteNonQuery()

            sqlTran.Commit()

        Catch sqlExec As SqlException
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            sqlTran = Nothing
            sqlParam = Nothing
            SqlCmd = Nothing
            DisposeConnect()
        End Try

    End Function
#End Region

#Region "Sample Type WebService"

    ''' <summary>
    ''' Follows the same flow as rSeasonSave, using row 0 of tblSampleTypeMst and rSampleTypeSave
    ''' with SampleType, STypeId and OpType.
    ''' </summary>
    <WebMethod(Description:="Sample Type Save")> _
    Public Function rSampleTypeSave(ByVal xmlDoc As XmlDocument) As String
        Dim saveCmd As SqlCommand
        Dim sqlParam As SqlParameter = New SqlParameter
        Dim i As Long

        Dim DS As DataSet = New DataSet
        DS = RetDataSet(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            If DS.Tables.Count <> 0 Then
                saveCmd = New SqlCommand
                sqlParam = New SqlParameter
                With saveCmd
                    .Connection = SqlCon
                    .CommandText = "rSampleTypeSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                With DS.Tables("tblSampleTypeMst").Rows(0)
                    sqlParam = saveCmd.Parameters.Add(New SqlParameter("@SampleType", Trim(.Item("SampleType"))))
                    sqlParam = saveCmd.Parameters.Add(New SqlParameter("@STypeId", Val(.Item("STypeId"))))
                    sqlParam = saveCmd.Parameters.Add(New SqlParameter("@OpType", Trim(.Item("OpType"))))

                    saveCmd.ExecuteNonQuery()
                End With
            End If

            sqlTran.Commit()

        Catch sqlExec As SqlException
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            saveCmd = Nothing
            sqlTran = Nothing
            sqlParam = Nothing
            DisposeConnect()
        End Try

    End Function


    ''' <summary>
    ''' Deletes one sample type by STypeId in its own transaction and returns the message of any
    ''' SqlException.
    ''' </summary>
    <WebMethod(Description:="Sample Type Delete")> _
    Public Function rSampleTypeDel(ByVal lngSTypeId As Long) As String

        Dim SqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim i As Integer
        Dim delTran As SqlTransaction

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            SqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rSampleTypeDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            sqlParam = SqlCmd.Parameters.Add(New SqlParameter("@STypeId", Val(lngSTypeId)))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)

            SqlCmd.ExecuteNonQuery()

            sqlTran.Commit()

        Catch sqlExec As SqlException
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            sqlTran = Nothing
            sqlParam = Nothing
            SqlCmd = Nothing
            DisposeConnect()
        End Try

    End Function
#End Region

#Region "Item Type WebService"

    <WebMethod(Description:="Type Master Save")> _
    Public Function rTypeSave(ByVal xmlDoc As XmlDocument) As String

        Dim SqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim i As Long
        Dim sqlParamRet As New SqlParameter
        Dim StrReturn As String

        Dim DS As DataSet = New DataSet
        DS = RetDataSet(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            If DS.Tables.Count <> 0 Then

                SqlCmd = New SqlCommand
                sqlParam = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "rTypeSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                With DS.Tables("tblTypeMst").Rows(0)
                    sqlParam = SqlCmd.Parameters.Add(New SqlParameter("@ItemType", Trim(.Item("ItemType"))))
                    ' InputOutput lets the procedure write @TypeId back, and setting SqlDbType to
                    ' Int replaces the type inferred from Val's Double. For example, a TypeId of
                    ' "0" is sent as 0, and the int the procedure assigns is read back after
                    ' execution.
                    sqlParamRet = SqlCmd.Parameters.Add(New SqlParameter("@TypeId", Val(.Item("TypeId"))))
                    sqlParamRet.Direction = ParameterDirection.InputOutput
                    sqlParamRet.SqlDbType = SqlDbType.Int
                    sqlParam = SqlCmd.Parameters.Add(New SqlParameter("@Type", Trim(.Item("Type"))))
                    sqlParam = SqlCmd.Parameters.Add(New SqlParameter("@OpType", Trim(.Item("OpType"))))

                    SqlCmd.ExecuteNonQuery()
                    ' The trimmed OpType is compared with the exact text "New"; any other value
                    ' makes the method return "".
                    If Trim(.Item("OpType")) = "New" Then
                        StrReturn = (sqlParamRet.Value)
                    Else
                        StrReturn = ""
                    End If
                End With
            End If

            sqlTran.Commit()
            ' Returning inside Try still runs Finally, so the connection is closed after the value
            ' has been taken.
            Return StrReturn

        Catch sqlExec As SqlException
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            sqlParam = Nothing
            sqlTran = Nothing
            SqlCmd = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one item type by TypeId in its own transaction and returns the message of any
    ''' SqlException.
    ''' </summary>
    <WebMethod(Description:="Type Master Delete")> _
    Public Function rTypeDel(ByVal intTypeId As Integer) As String

        Dim SqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim i As Integer

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            SqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rTypeDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            sqlParam = SqlCmd.Parameters.Add(New SqlParameter("@TypeId", Val(intTypeId)))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)

            SqlCmd.ExecuteNonQuery()

            sqlTran.Commit()

        Catch sqlExec As SqlException
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            SqlCmd = Nothing
            sqlParam = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try

    End Function
#End Region

#Region "Division WebServices"
    ''' <summary>
    ''' Follows the same flow as rSeasonSave, using row 0 of tblDivisionMst and rDivisionSave with
    ''' Division, DivId and OpType.
    ''' </summary>
    <WebMethod(Description:="Content Save")> _
    Public Function rDivisionSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim i As Long

        Dim DS As DataSet = New DataSet
        DS = RetDataSet(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            If DS.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                sqlParam = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "rDivisionSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                With DS.Tables("tblDivisionMst").Rows(0)
                    sqlParam = SqlCmd.Parameters.Add(New SqlParameter("@Division", Trim(.Item("Division"))))
                    ' DivId goes through Val, so a blank or non-numeric id is sent as 0.
                    sqlParam = SqlCmd.Parameters.Add(New SqlParameter("@DivId", Val(.Item("DivId"))))
                    sqlParam = SqlCmd.Parameters.Add(New SqlParameter("@OpType", Trim(.Item("OpType"))))

                    SqlCmd.ExecuteNonQuery()
                End With
            End If

            sqlTran.Commit()

        Catch sqlExec As SqlException
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            sqlParam = Nothing
            sqlTran = Nothing
            SqlCmd = Nothing
            DisposeConnect()
        End Try
    End Function

#End Region

End Class
