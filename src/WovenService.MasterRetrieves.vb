Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.Xml

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function Testing(ByVal strSeason1 As String, ByVal strSeason2 As String) As String

        Dim sqlComm As New SqlCommand

        Dim sqlParam As New SqlParameter

        ' MakeConnect must run before BeginTransaction, which needs SqlCon open. The outer Finally
        ' pairs it with DisposeConnect whether the inner block returns, commits or lets a non-SQL
        ' exception escape.
        MakeConnect()
        Try

            ' This stays unassigned until BeginTransaction succeeds, so the rollback below checks
            ' it for Nothing in case the failure came before a transaction existed.
            Dim sqlTrans As SqlTransaction

            Dim errs As SqlException

            Try
                sqlComm = New SqlCommand
                sqlParam = New SqlParameter()

                sqlTrans = SqlCon.BeginTransaction()
                ' A command on a connection with a pending transaction must be enlisted in that
                ' transaction, or ExecuteNonQuery fails; both executions below share this one.
                sqlComm.Transaction = sqlTrans

                With sqlComm
                    .Connection = SqlCon
                    .CommandText = "rSeasonSave"
                    .CommandType = CommandType.StoredProcedure
                End With

                ' Add(name, value) infers each parameter's type from its value: the trimmed season
                ' goes as text, Val(0) as a Double zero and "New" as text.
                sqlParam = sqlComm.Parameters.Add("@Season", (Trim(strSeason1)))
                sqlParam = sqlComm.Parameters.Add("@SeasonId", Val(0))
                sqlParam = sqlComm.Parameters.Add("@OpType", (Trim("New")))
                ' The affected-row count is discarded, so a procedure call that changes no rows
                ' still counts as success.
                sqlComm.ExecuteNonQuery()

                With sqlComm
                    .Connection = SqlCon
                    .CommandText = "rSeasonSave"
                    .CommandType = CommandType.StoredProcedure
                End With

                ' The parameters created for the first call are reused here with new values, so
                ' these names must match the ones added above exactly.
                sqlComm.Parameters("@Season").Value = (Trim(strSeason2))
                sqlComm.Parameters("@SeasonId").Value = 0
                sqlComm.Parameters("@OpType").Value = "New"
                sqlComm.ExecuteNonQuery()

                ' Commit happens only after both calls succeed, so an error on the second season
                ' also undoes the first.
                sqlTrans.Commit()

            Catch errs
                ' Only SqlException is caught here; any other exception skips the rollback and
                ' propagates after the Finally block.
                If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
                Return (errs.Message)
            End Try
        Finally
            DisposeConnect()
        End Try
    End Function
    '----- Parameters Table Details Save Page

    <WebMethod(Description:=" Company Parameters Details To Save")> _
    Public Function SaveParameterDtl(ByVal XmlDoc As XmlDocument) As String

        ' Writes one company's parameter row. The incoming XML is turned into a DataSet, the first
        ' row of its tblParameters table is read, and each column is passed to WParamereSaveDtl
        ' after CStr and Trim. @OpType comes from the same row, so the caller chooses the
        ' operation the procedure performs. Like Testing, it returns Nothing on success and the
        ' message text on a SqlException.
        Dim sqlComm As SqlCommand
        Dim sqlParam As SqlParameter
        Dim DS As DataSet
        DS = New DataSet()
        sqlParam = New SqlParameter()
        ' RetDataSet runs before MakeConnect, so input that cannot be read fails before any
        ' connection is made. This assignment replaces the DataSet created two lines up.
        DS = RetDataSet(XmlDoc)
        MakeConnect()
        Try
            Dim errs As SqlException
            Try

                sqlComm = New SqlCommand
                sqlParam = New SqlParameter()

                With sqlComm
                    .Connection = SqlCon
                    .CommandText = "WParamereSaveDtl"
                    .CommandType = CommandType.StoredProcedure
                End With

                Dim dr As DataRow
                ' Only row 0 is used and any extra rows are ignored. An empty or missing
                ' tblParameters table raises an exception that is not a SqlException, so it
                ' propagates instead of being returned as text.
                dr = DS.Tables.Item("tblParameters").Rows(0)

                ' All 23 values go as trimmed strings whatever the column's real type, and the
                ' server does the conversion. A DBNull cell makes CStr throw, so every listed
                ' column must be present and non-null, and each name must match a parameter the
                ' procedure declares.
                sqlParam = sqlComm.Parameters.Add("@CompanyId", (Trim(CStr(dr.Item("CompanyId")))))
                sqlParam = sqlComm.Parameters.Add("@FabPoDays", (Trim(CStr(dr.Item("FabPoDays")))))
                sqlParam = sqlComm.Parameters.Add("@FabFstDays", (Trim(CStr(dr.Item("FabFstDays")))))
                sqlParam = sqlComm.Parameters.Add("@FabSndDays", (Trim(CStr(dr.Item("FabSndDays")))))
                sqlParam = sqlComm.Parameters.Add("@TrimPoDays", (Trim(CStr(dr.Item("TrimPoDays")))))
                sqlParam = sqlComm.Parameters.Add("@TrimFstDays", (Trim(CStr(dr.Item("TrimFstDays")))))
                sqlParam = sqlComm.Parameters.Add("@TrimSndDays", (Trim(CStr(dr.Item("TrimSndDays")))))
                sqlParam = sqlComm.Parameters.Add("@FabCode", (Trim(CStr(dr.Item("FabCode")))))
                sqlParam = sqlComm.Parameters.Add("@TrimCode", (Trim(CStr(dr.Item("TrimCode")))))
                sqlParam = sqlComm.Parameters.Add("@PackCode", (Trim(CStr(dr.Item("PackCode")))))
                sqlParam = sqlComm.Parameters.Add("@OtherCode", (Trim(CStr(dr.Item("OtherCode")))))
                sqlParam = sqlComm.Parameters.Add("@FabApp", (Trim(CStr(dr.Item("FabApp")))))
                sqlParam = sqlComm.Parameters.Add("@TrimApp", (Trim(CStr(dr.Item("TrimApp")))))
                sqlParam = sqlComm.Parameters.Add("@FabPoAllow", (Trim(CStr(dr.Item("FabPoAllow")))))
                sqlParam = sqlComm.Parameters.Add("@TrimPoAllow", (Trim(CStr(dr.Item("TrimPoAllow")))))
                sqlParam = sqlComm.Parameters.Add("@FabRecAllow", (Trim(CStr(dr.Item("FabRecAllow")))))
                sqlParam = sqlComm.Parameters.Add("@TrimRecAllow", (Trim(CStr(dr.Item("TrimRecAllow")))))
                sqlParam = sqlComm.Parameters.Add("@FabIssAllow", (Trim(CStr(dr.Item("FabIssAllow")))))
                sqlParam = sqlComm.Parameters.Add("@TrimIssAllow", (Trim(CStr(dr.Item("TrimIssAllow")))))
                sqlParam = sqlComm.Parameters.Add("@InvCode", (Trim(CStr(dr.Item("InvCode")))))
                sqlParam = sqlComm.Parameters.Add("@ProCode", (Trim(CStr(dr.Item("ProCode")))))
                sqlParam = sqlComm.Parameters.Add("@SampCode", (Trim(CStr(dr.Item("SampCode")))))
                sqlParam = sqlComm.Parameters.Add("@OpType", (Trim(CStr(dr.Item("OpType")))))
                sqlComm.ExecuteNonQuery()

                dr = Nothing

            Catch errs
                ' The connection is still released by the outer Finally after this Return.
                Return (errs.Message)
            End Try
        Finally
            DisposeConnect()
            sqlComm = Nothing
            sqlParam = Nothing
        End Try
    End Function


    ' Parameters Details Return Function

    <WebMethod(Description:="Retrieve Parameter  Details")> _
    Public Function RetParameterDtl(ByVal lngEvalId As Integer) As XmlDocument

        ' Reads the parameter settings for one company, passing lngEvalId as @CompanyId, and
        ' returns what WParameterRet yields after GetXMLDoc converts the filled DataSet.
        Dim sqlComm As SqlCommand
        Dim sqlParam As SqlParameter
        Dim DS As DataSet
        Dim sqlDap As SqlDataAdapter
        Dim resultXml As XmlDocument
        DS = New DataSet()

        sqlDap = New SqlDataAdapter
        sqlComm = New SqlCommand
        sqlParam = New SqlParameter()

        Try
            Dim errs As SqlException
            Try

                ' Connecting inside the Try means the Finally's DisposeConnect also runs when
                ' connecting itself fails.
                MakeConnect()

                With sqlComm
                    .Connection = SqlCon
                    .CommandText = "WParameterRet"
                    .CommandType = CommandType.StoredProcedure
                End With

                ' Val turns the Integer into a Double, so the parameter's type is inferred as
                ' floating point rather than integer.
                sqlParam = sqlComm.Parameters.Add("@CompanyId", Val(lngEvalId))

                sqlDap.SelectCommand = sqlComm
                ' Fill opens the command's connection only if it is closed and leaves an open one
                ' open. Each result set becomes its own table in DS.
                sqlDap.Fill(DS)
                resultXml = New XmlDocument
                resultXml = GetXMLDoc(DS)

            Catch errs
                ' The SqlException goes back to the caller after the Finally disposes the
                ' connection; unlike the save methods, no error text is returned.
                Throw errs
            End Try
        Finally
            DisposeConnect()
            sqlComm = Nothing
        End Try
        ' This is reached only when no exception escaped, so resultXml has been assigned by
        ' GetXMLDoc.
        Return resultXml
    End Function

    ''' <summary>
    ''' Returns every row from GetLogin as XML and takes no parameters. Most Rep methods below
    ''' follow the same shape. They fill DS and SqlDataAdap, then call DisposeConnect as soon as
    ''' Fill completes so the connection is released before GetXMLDoc runs. On an exception they
    ''' call DisposeConnect and rethrow with a bare Throw, which keeps the original stack trace.
    ''' </summary>
    <WebMethod(Description:="Login Details To Get")> _
    Public Function LoginRet() As XmlDocument
        Dim SqlCom As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim lngCountId As Long
        ' DS is not a local, so the methods of this instance share it, and each call replaces it
        ' with a fresh DataSet before filling.
        DS = New DataSet()
        MakeConnect()
        Try
            SqlCom = New SqlCommand
            SqlParam = New SqlParameter

            With SqlCom
                .Connection = SqlCon
                .CommandText = "GetLogin"
                .CommandType = CommandType.StoredProcedure
            End With
            ' SqlDataAdap is likewise not local; each call replaces the adapter built by the
            ' previous one.
            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the result of ARepCompanyMst as XML, with no filter.
    ''' </summary>
    <WebMethod(Description:="Company Details To Get")> _
    Public Function RepCompanyMst() As XmlDocument
        DS = New DataSet()
        MakeConnect()
        Try
            Dim SqlComm As SqlCommand
            Dim lngCountId As Long
            SqlComm = New SqlCommand
            With SqlComm
                .Connection = SqlCon
                .CommandText = "ARepCompanyMst"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same shape for ARepBuyerMst, with no parameters.
    ''' </summary>
    <WebMethod(Description:="Buyer Details To be Entered")> _
    Public Function RepBuyerMst() As XmlDocument
        DS = New DataSet()
        MakeConnect()
        Try
            Dim SqlComm As SqlCommand
            Dim lngCountId As Long
            SqlComm = New SqlCommand
            With SqlComm
                .Connection = SqlCon
                .CommandText = "ARepBuyerMst"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    <WebMethod(Description:="General Details To be Entered")> _
    Public Function RepGenMst(ByVal cond As String) As XmlDocument
        DS = New DataSet()
        MakeConnect()
        Try
            Dim SqlComm As SqlCommand
            Dim SqlParam As SqlParameter
            Dim lngCountId As Long
            SqlComm = New SqlCommand
            With SqlComm
                .Connection = SqlCon
                .CommandText = "ARepGenMst"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlComm.Parameters.Add("@Cond", Trim(cond))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function


    <WebMethod(Description:="Garment Details To Get")> _
    Public Function RepGarmentMst(ByVal Cond As String) As XmlDocument
        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim lngCountId As Long
        DS = New DataSet()
        MakeConnect()
        Try
            SqlComm = New SqlCommand
            With SqlComm
                .Connection = SqlCon
                .CommandText = "ARepGarmentMst"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlComm.Parameters.Add("@Cond", (Trim(Cond)))

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the ARepSeasonMst result with no parameters, the list that Testing's rSeasonSave
    ''' calls add to.
    ''' </summary>
    <WebMethod(Description:="Season To Get")> _
    Public Function RepSeasonMst() As XmlDocument
        DS = New DataSet()
        MakeConnect()
        Try
            Dim SqlComm As SqlCommand
            Dim lngCountId As Long
            SqlComm = New SqlCommand
            With SqlComm
                .Connection = SqlCon
                .CommandText = "ARepSeasonMst"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    <WebMethod(Description:="Common Details To Get")> _
    Public Function RepCommonMst(ByVal Cond As String) As XmlDocument
        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim lngCountId As Long
        DS = New DataSet()
        MakeConnect()
        Try
            SqlComm = New SqlCommand
            With SqlComm
                .Connection = SqlCon
                .CommandText = "ARepCommonMst"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlComm.Parameters.Add("@Cond", (Trim(Cond)))

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the ARepComponentMst result with no parameters.
    ''' </summary>
    <WebMethod(Description:="Component Details Details To Get")> _
    Public Function RepComponentMst() As XmlDocument
        DS = New DataSet()
        MakeConnect()
        Try
            Dim SqlComm As SqlCommand
            Dim lngCountId As Long
            SqlComm = New SqlCommand
            With SqlComm
                .Connection = SqlCon
                .CommandText = "ARepComponentMst"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    <WebMethod(Description:="Content Details To Get")> _
    Public Function RepContentMst(ByVal cond As String) As XmlDocument
        DS = New DataSet()
        MakeConnect()
        Try
            Dim SqlComm As SqlCommand
            Dim SqlParam As SqlParameter
            Dim lngCountId As Long
            SqlComm = New SqlCommand
            With SqlComm
                .Connection = SqlCon
                .CommandText = "ARepContentMst"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlComm.Parameters.Add("@Cond", Trim(cond))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fills from ARepTrackMst, but its error path differs from the methods above: nothing is
    ''' rethrown and DisposeConnect is not called there.
    ''' </summary>
    <WebMethod(Description:="Content Details To Get")> _
    Public Function RepTrackMst() As XmlDocument
        DS = New DataSet()
        MakeConnect()
        Try
            Dim SqlComm As SqlCommand
            Dim lngCountId As Long
            SqlComm = New SqlCommand
            With SqlComm
                .Connection = SqlCon
                .CommandText = "ARepTrackMst"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            ' Inside its own body, the bare name RepTrackMst with no argument list refers to the
            ' function's return variable, not a recursive call. That variable is still Nothing, so
            ' a failure reaches the caller as Nothing, not as an exception.
            Return RepTrackMst
        End Try
    End Function


    ''' <summary>
    ''' Same error handling as RepTrackMst: any failure while reading aRepCountMst yields Nothing.
    ''' </summary>
    <WebMethod(Description:="Count Details to Get")> _
    Public Function RepCountMst() As XmlDocument
        Dim SqlComm As New SqlCommand

        DS = New DataSet()
        MakeConnect()
        Try
            With SqlComm
                .Connection = SqlCon
                .CommandText = "aRepCountMst"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            ' The function name without arguments is the still-unassigned return value, so this
            ' returns Nothing.
            Return RepCountMst
        End Try
    End Function

    ''' <summary>
    ''' Reads aRepCountryMst; on failure it returns Nothing through the same return-variable form.
    ''' </summary>
    <WebMethod(Description:="Country Details to Get")> _
    Public Function RepCountryMst() As XmlDocument
        Dim SqlComm As SqlCommand
        DS = New DataSet()
        MakeConnect()
        Try
            SqlComm = New SqlCommand
            With SqlComm
                .Connection = SqlCon
                .CommandText = "aRepCountryMst"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            Return RepCountryMst
        End Try
    End Function

    <WebMethod(Description:="FabricDetails to Get")> _
    Public Function RepFabricMst(ByVal cond As String) As XmlDocument
        DS = New DataSet()
        MakeConnect()
        Try
            Dim SqlComm As SqlCommand
            Dim SqlParam As SqlParameter
            SqlComm = New SqlCommand
            With SqlComm
                .Connection = SqlCon
                .CommandText = "aRepFabricMst"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlComm.Parameters.Add("@Cond", Trim(cond))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            Return RepFabricMst
        End Try
    End Function

    <WebMethod(Description:="Trims Details to Get")> _
    Public Function RepTrimMst(ByVal Cond As String) As XmlDocument
        Dim sqlComm As New SqlCommand
        Dim sqlParam As New SqlParameter
        sqlComm = New SqlCommand
        sqlParam = New SqlParameter
        DS = New DataSet()
        MakeConnect()
        Try
            With sqlComm
                .Connection = SqlCon
                .CommandText = "aRepTrimMst"
                .CommandType = CommandType.StoredProcedure
            End With

            ' The SqlParameter objects created above are replaced by the one Add returns, and only
            ' that one is attached to the command.
            sqlParam = sqlComm.Parameters.Add("@cond", Trim(Cond))

            SqlDataAdap = New SqlDataAdapter(sqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the aRepTaxMst result with no parameters; errors return Nothing.
    ''' </summary>
    <WebMethod(Description:="Tax Details to Get")> _
    Public Function RepTaxMst() As XmlDocument
        DS = New DataSet()
        Dim sqlComm As New SqlCommand
        MakeConnect()
        Try
            With sqlComm
                .Connection = SqlCon
                .CommandText = "aRepTaxMst"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlDataAdap = New SqlDataAdapter(sqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            Return RepTaxMst
        End Try
    End Function

    <WebMethod(Description:="Buyer Log  to Get")> _
    Public Function RepBuyerLogMst(ByVal Cond As Integer) As XmlDocument
        Dim sqlComm As SqlCommand
        Dim sqlParam As New SqlParameter
        DS = New DataSet()
        sqlComm = New SqlCommand
        sqlParam = New SqlParameter
        MakeConnect()
        Try
            With sqlComm
                .Connection = SqlCon
                .CommandText = "aRepBuyerLogMst"
                .CommandType = CommandType.StoredProcedure
            End With

            sqlParam = sqlComm.Parameters.Add("@UserId", Trim(CStr(Cond)))
            SqlDataAdap = New SqlDataAdapter(sqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Also reads buyer log data for one user, but from aRepBuyerLogMst_MultiUser. Val sends UserId
    ''' as a Double rather than a string, and on error the method returns Nothing instead of
    ''' rethrowing.
    ''' </summary>
    <WebMethod(Description:="Buyer Log  to Get")> _
    Public Function RepBuyerLogMst_Multi(ByVal UserId As Integer) As XmlDocument
        Dim sqlComm As SqlCommand
        Dim sqlParam As New SqlParameter
        DS = New DataSet()
        sqlComm = New SqlCommand
        sqlParam = New SqlParameter
        MakeConnect()
        Try
            With sqlComm
                .Connection = SqlCon
                .CommandText = "aRepBuyerLogMst_MultiUser"
                .CommandType = CommandType.StoredProcedure
            End With

            sqlParam = sqlComm.Parameters.Add("@UserId", Val(UserId))
            SqlDataAdap = New SqlDataAdapter(sqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim oXml As New XmlDocument
            oXml = GetXMLDoc(DS)
            Return oXml
        Catch ex As Exception
            ' As in RepTrackMst, the bare name is the unassigned return value, so the result is
            ' Nothing.
            Return RepBuyerLogMst_Multi
        End Try
    End Function

End Class
