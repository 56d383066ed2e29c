Option Strict Off
Imports System.Data.SqlClient
Imports System.Web.Services

Partial Public Class WovenService
    Inherits System.Web.Services.WebService




    ''' <summary>
    ''' Saves a supplier costing as a header plus detail lines in one transaction and returns the
    ''' costing number as text, or the SQL error text if a SqlException occurs. The header row of
    ''' tblSuppCostHdr goes to BSupplierCostHdrSave, and each row of tblSuppCostDtl goes to
    ''' BSupplierCostDtlSave under the header's number. UpSuppCost is called around these steps with
    ''' the header's Orderid, so UpdateSuppCost runs inside the same transaction.
    ''' </summary>
    <WebMethod(Description:="Supplier Costing Save ")> _
    Public Function BSupplierCostingSave(ByVal xmlDoc As System.Xml.XmlDocument) As String


        Dim SqlCom As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim DS As New DataSet
        Dim str As String
        Dim i, intSlno As Integer
        Dim lngMax As Long
        Dim lngCostNo As Integer
        Dim CostId As SqlParameter

        DS = RetDataSet(xmlDoc)

        ' The connection and transaction are opened before the Try, so a failure in MakeConnect or
        ' BeginTransaction escapes to the caller instead of being returned as a message.
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If DS.Tables.Count <> 0 Then

                SqlCom = New SqlCommand
                SqlParam = New SqlParameter

                With SqlCom
                    .Connection = SqlCon
                    .CommandText = "BSupplierCostHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                With DS.Tables("tblSuppCostHdr").Rows(0)
                    ' @SuppCostNo is both sent and read back. The InputOutput direction lets
                    ' BSupplierCostHdrSave write the costing number it assigns, and setting
                    ' SqlDbType.Int replaces the type inferred from the Double that Val produced.
                    CostId = SqlCom.Parameters.Add("@SuppCostNo", Val(.Item("SuppCostNo")))
                    CostId.Direction = ParameterDirection.InputOutput
                    CostId.SqlDbType = SqlDbType.Int
                    SqlParam = SqlCom.Parameters.Add("@CostDt", Trim(.Item("CostDt")))
                    SqlParam = SqlCom.Parameters.Add("@DelDt", Trim(.Item("DelDt")))
                    SqlParam = SqlCom.Parameters.Add("@Orderid", Val(.Item("Orderid")))
                    SqlParam = SqlCom.Parameters.Add("@AvgCost", Val(.Item("AvgCost")))
                    SqlParam = SqlCom.Parameters.Add("@SuppCost", Val(.Item("SuppCost")))
                    SqlParam = SqlCom.Parameters.Add("@ConfimCost", Val(.Item("ConfimCost")))
                    SqlParam = SqlCom.Parameters.Add("@Confimby", Val(.Item("Confimby")))
                    SqlParam = SqlCom.Parameters.Add("@ConfirmDt", Trim(.Item("ConfirmDt")))
                    SqlParam = SqlCom.Parameters.Add("@Unit", Trim(.Item("Unit")))
                    SqlParam = SqlCom.Parameters.Add("@SupplierId", Val(.Item("SupplierId")))
                    SqlParam = SqlCom.Parameters.Add("@Approved", Trim(.Item("Approved")))
                    SqlParam = SqlCom.Parameters.Add("@OpType", Trim(.Item("OpType")))

                    ' For any OpType other than New, UpdateSuppCost runs with Type 0 before the
                    ' header procedure, and the number already in SuppCostNo is kept for the
                    ' detail rows. For example, a header with SuppCostNo 42 saves its details
                    ' under 42 and returns "42".
                    If Trim(.Item("OpType")) <> "New" Then
                        lngCostNo = Val(.Item("SuppCostNo"))
                        intSlno = 0
                        Call UpSuppCost(DS.Tables("tblSuppCostHdr").Rows(0).Item("Orderid"), intSlno)
                    End If

                    SqlCom.ExecuteNonQuery()

                    ' For New, the number is read from the output parameter after execution. If
                    ' the procedure writes 57 into @SuppCostNo, every detail row below is saved
                    ' under 57 and the method returns "57".
                    If Trim(.Item("OpType")) = "New" Then
                        lngCostNo = CostId.Value
                    End If
                End With

                Try
                    ' If the XML carries no tblSuppCostDtl table, the Tables lookup yields Nothing
                    ' and reading Rows raises NullReferenceException. The empty Catch below
                    ' absorbs it, so the header is still committed without details.
                    If DS.Tables("tblSuppCostDtl").Rows.Count <> 0 Then
                        With DS.Tables("tblSuppCostDtl")
                            For i = 0 To .Rows.Count - 1
                                ' A new command is built for each detail row, so parameters from
                                ' the previous row are not carried over. Each row supplies its own
                                ' Slno and OpType, while the costing number comes from the header
                                ' step.
                                SqlCom = New SqlCommand
                                SqlParam = New SqlParameter
                                SqlCom.Connection = SqlCon
                                SqlCom.CommandText = "BSupplierCostDtlSave"
                                SqlCom.CommandType = CommandType.StoredProcedure
                                SqlCom.Transaction = sqlTran

                                SqlParam = SqlCom.Parameters.Add("@SuppCostNo", Val(lngCostNo))
                                SqlParam = SqlCom.Parameters.Add("@ProcessDesc", Trim(.Rows(i).Item("ProcessDesc")))
                                SqlParam = SqlCom.Parameters.Add("@AvgCost", Val(.Rows(i).Item("AvgCost")))
                                SqlParam = SqlCom.Parameters.Add("@SuppCost", Val(.Rows(i).Item("SuppCost")))
                                SqlParam = SqlCom.Parameters.Add("@Currc", Trim(.Rows(i).Item("Currc")))
                                SqlParam = SqlCom.Parameters.Add("@Slno", Val(.Rows(i).Item("Slno")))
                                SqlParam = SqlCom.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))

                                SqlCom.ExecuteNonQuery()

                            Next
                        End With
                    End If
                Catch ex As System.NullReferenceException

                End Try

            End If

            ' UpdateSuppCost runs again with Type 1 unless the header's OpType is Delete. Combined
            ' with the earlier call, New runs only Type 1, Delete runs only Type 0, and any other
            ' OpType runs Type 0 before the save and Type 1 after it.
            If Trim(DS.Tables("tblSuppCostHdr").Rows(0).Item("OpType")) <> "Delete" Then
                intSlno = 1
                Call UpSuppCost(DS.Tables("tblSuppCostHdr").Rows(0).Item("Orderid"), intSlno)
            End If
            ' The number is turned into text here, but it is only returned after Commit succeeds;
            ' otherwise the Catch replaces it with the error message.
            str = lngCostNo.ToString

            sqlTran.Commit()

        Catch SqlExp As SqlException
            ' Rollback undoes the header, detail and UpdateSuppCost work together, since all of it
            ' ran on sqlTran. The same String then carries the error text instead of a costing
            ' number.
            sqlTran.Rollback()
            str = SqlExp.Message

        Finally
            SqlCom = Nothing
            sqlTran = Nothing
            SqlParam = Nothing
            DisposeConnect()
        End Try
        Return str
    End Function

    ''' <summary>
    ''' Runs BSuppCostPrint for one costing number and returns the result sets as an XML document
    ''' built by GetXMLDoc. The filled DataSet is the class-level DS field rather than a local, and
    ''' no transaction is attached to the command.
    ''' </summary>
    <WebMethod(Description:="Supplier Costing Print ")> _
    Public Function SupplierCostPrintRet(ByVal lngCostno As Long) As System.Xml.XmlDocument

        Dim SqlCom As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim docData As System.Xml.XmlDocument
        Dim lngMax As Long

        DS = New DataSet

        MakeConnect()

        Try
            SqlCom = New SqlCommand
            SqlParam = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "BSuppCostPrint"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlCom.Parameters.Add("@SuppCostNo", Val(lngCostno))

            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)

            ' The connection is released once the data is in memory, before the conversion to XML.
            ' The empty Catch below means any exception ends the function without a Return, so the
            ' caller receives Nothing rather than an error.
            DisposeConnect()

            docData = New System.Xml.XmlDocument
            docData = GetXMLDoc(DS)
            Return docData

        Catch exp As Exception


        End Try

    End Function
    Public Function UpSuppCost(ByVal lngGRNO As Long, ByVal Type As Integer) As System.Xml.XmlDocument

        Dim SqlCom As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim docData As System.Xml.XmlDocument
        Dim i, lngMax As Integer
        Dim lngGrn, lngQty As Long
        DS = New DataSet

        Try
            SqlCom = New SqlCommand
            SqlParam = New SqlParameter

            With SqlCom
                .Connection = SqlCon
                .CommandText = "UpdateSuppCost"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            SqlParam = SqlCom.Parameters.Add("@OrderId", Val(lngGRNO))
            SqlParam = SqlCom.Parameters.Add("@Type", Val(Type))
            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)

            docData = New System.Xml.XmlDocument
            docData = GetXMLDoc(DS)
            Return docData

        Catch exp As Exception
            ' A bare Throw keeps the original exception, so a SqlException here reaches
            ' BSupplierCostingSave's Catch and rolls back the whole costing.
            Throw

        End Try


    End Function


    ''' <summary>
    ''' Returns the rows for one supplier costing number as XML through rSupplierCostNoRet. It fills
    ''' a local DataSet named Details rather than the shared DS field.
    ''' </summary>
    <WebMethod(Description:="To Retrieve Supplier CostNo")> _
    Public Function SupplierCostNoRetrieve(ByVal strSuppCostNo As String) As System.Xml.XmlDocument


        Dim SqlCom As New SqlCommand
        Dim DS As New DataSet("Details")
        Dim DA As New SqlDataAdapter
        Dim SqlParam As New SqlParameter
        Dim docData As System.Xml.XmlDocument

        Try
            MakeConnect()

            With SqlCom
                .Connection = SqlCon
                .CommandText = "rSupplierCostNoRet"
                .CommandType = CommandType.StoredProcedure
            End With


            ' The number arrives as text and is converted with Val, so "105" is sent as 105 and
            ' text with no leading digits is sent as 0.
            SqlParam = SqlCom.Parameters.Add("@SuppCostNo", Val(strSuppCostNo))

            DA.SelectCommand = SqlCom
            DA.Fill(DS)

            docData = New System.Xml.XmlDocument
            docData = GetXMLDoc(DS)
        Catch SqlExp As SqlException
            ' A SqlException is only written to debug output, which is compiled out of release
            ' builds. docData then stays Nothing and is returned as Nothing, while DisposeConnect
            ' in Finally still runs.
            Debug.Write(SqlExp.Message)
        Finally
            DisposeConnect()
        End Try

        Return docData

    End Function
    <WebMethod(Description:="Supplier Costing Photo Retrive")> _
    Public Function PhotoRetrive(ByVal lngCostno As Integer) As DataSet

        Dim SqlCom As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim docData As System.Xml.XmlDocument
        Dim lngMax As Long

        DS = New DataSet

        MakeConnect()

        Try
            SqlCom = New SqlCommand
            SqlParam = New SqlParameter

            With SqlCom
                .Connection = SqlCon
                .CommandText = "BCostingImage"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            SqlParam = SqlCom.Parameters.Add("@OrderId", Val(lngCostno))

            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)

            DisposeConnect()

            Return DS


        Catch exp As Exception

        End Try
    End Function

    ''' <summary>
    ''' Loads the process descriptions for an order through BLoadProcessDesc and returns them as
    ''' XML. It uses the same Val conversion, debug-only error reporting and Nothing result on
    ''' SqlException as SupplierCostNoRetrieve.
    ''' </summary>
    <WebMethod(Description:="To Retrieve Process Description")> _
    Public Function ProcessDescRetrieve(ByVal strOrderId As String) As System.Xml.XmlDocument


        Dim SqlCom As New SqlCommand
        Dim DS As New DataSet("Details")
        Dim DA As New SqlDataAdapter
        Dim SqlParam As New SqlParameter
        Dim docData As System.Xml.XmlDocument

        Try
            MakeConnect()

            With SqlCom
                .Connection = SqlCon
                .CommandText = "BLoadProcessDesc"
                .CommandType = CommandType.StoredProcedure
            End With


            SqlParam = SqlCom.Parameters.Add("@OrderId", Val(strOrderId))

            DA.SelectCommand = SqlCom
            DA.Fill(DS)

            docData = New System.Xml.XmlDocument
            docData = GetXMLDoc(DS)
        Catch SqlExp As SqlException
            Debug.Write(SqlExp.Message)
        Finally
            DisposeConnect()
        End Try

        Return docData

    End Function
    ''' <summary>
    ''' Saves one color master row taken from row 0 of tblColorMst through bColorSave. ColorCode and
    ''' ColorDesc are trimmed text, ColorId is converted with Val, and OpType is passed on for the
    ''' procedure to act on. The result is Nothing on success, or the SqlException message after a
    ''' rollback.
    ''' </summary>
    <WebMethod(Description:="Color Master Save")> _
    Public Function bColorSave(ByVal xmlDoc As System.Xml.XmlDocument) As String

        Dim SqlCom As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim DS As New DataSet

        DS = RetDataSet(xmlDoc)

        Dim lngMax As Long
        Try
            MakeConnect()
            ' Handling Begin Transaction
            sqlTran = SqlCon.BeginTransaction
            ' With no tables in the XML, nothing is saved and the empty transaction is committed.
            If DS.Tables.Count <> 0 Then
                SqlCom = New SqlCommand
                SqlParam = New SqlParameter

                With SqlCom
                    .Connection = SqlCon
                    .CommandText = "bColorSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                With DS.Tables("tblColorMst").Rows(0)
                    SqlParam = SqlCom.Parameters.Add("@ColorCode", Trim(.Item("ColorCode")))
                    SqlParam = SqlCom.Parameters.Add("@ColorId", Val(.Item("ColorId")))
                    SqlParam = SqlCom.Parameters.Add("@ColorDesc", Trim(.Item("ColorDesc")))
                    SqlParam = SqlCom.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    SqlCom.ExecuteNonQuery()
                End With
            End If
            ' Handling Commit Transaction
            sqlTran.Commit()

        Catch SqlExp As SqlException
            ' Handling Rollback Transaction
            sqlTran.Rollback()
            Return SqlExp.Message
        Finally
            SqlParam = Nothing
            sqlTran = Nothing
            SqlParam = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a color by id through the rColorDelete procedure. The transaction is committed on
    ''' success and rolled back on a SqlException, whose message becomes the result.
    ''' </summary>
    <WebMethod(Description:="Color Master Delete")> _
    Public Function bColorDelete(ByVal intColorId As Integer) As String

        Dim SqlCom As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim lngMax As Integer
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            SqlCom = New SqlCommand
            SqlParam = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "rColorDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            SqlParam = SqlCom.Parameters.Add("@ColorId", Val(intColorId))
            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlCom.ExecuteNonQuery()
            sqlTran.Commit()
        Catch SqlExp As SqlException
            sqlTran.Rollback()
            Return SqlExp.Message
        Finally
            SqlParam = Nothing
            sqlTran = Nothing
            SqlParam = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Returns the full color master list as XML, since bRepColorMst takes no parameters. Any
    ''' exception leaves the function without a Return, so Nothing comes back.
    ''' </summary>
    <WebMethod(Description:="Color Details to Get")> _
    Public Function RepColorMst() As System.Xml.XmlDocument
        Dim SqlCom As SqlCommand
        Dim DS As New DataSet
        Dim docData As System.Xml.XmlDocument

        DS = New DataSet

        MakeConnect()

        Try
            SqlCom = New SqlCommand
            With SqlCom
                .Connection = SqlCon
                .CommandText = "bRepColorMst"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)

            DisposeConnect()

            docData = New System.Xml.XmlDocument
            docData = GetXMLDoc(DS)

            Return docData

        Catch exp As Exception

        End Try
    End Function
    ''' <summary>
    ''' Fetches the pre-costing review for one cost number from RPreCostReviewRet and returns the
    ''' filled class-level DS directly. Exceptions are swallowed and yield Nothing.
    ''' </summary>
    <WebMethod(Description:="Pre Costing Details To Get")> _
    Public Function PreCostingSummaryRet(ByVal lngCostno As Long) As DataSet

        Dim SqlCom As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim docData As System.Xml.XmlDocument
        Dim lngMax As Long

        DS = New DataSet

        MakeConnect()

        Try
            SqlCom = New SqlCommand
            SqlParam = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "RPreCostReviewRet"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlCom.Parameters.Add("@CostNo", Val(lngCostno))

            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)

            DisposeConnect()

            Return DS

        Catch exp As Exception

        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as PreCostingSummaryRet but reads RFactoryCostReviewRet, so the two
    ''' differ only in which procedure answers for the given cost number.
    ''' </summary>
    <WebMethod(Description:="Factory Costing Details To Get")> _
    Public Function FactoryCostingSummaryRet(ByVal lngCostno As Long) As DataSet

        Dim SqlCom As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim docData As System.Xml.XmlDocument
        Dim lngMax As Long

        DS = New DataSet

        MakeConnect()

        Try
            SqlCom = New SqlCommand
            SqlParam = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "RFactoryCostReviewRet"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlCom.Parameters.Add("@CostNo", Val(lngCostno))

            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)

            DisposeConnect()

            Return DS

        Catch exp As Exception

        End Try
    End Function


    <WebMethod(Description:="Pre Costing Details To Get")> _
    Public Function PreCostingRet(ByVal lngCostno As Long, ByVal BoolFactory As Boolean) As DataSet

        Dim SqlCom As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim docData As System.Xml.XmlDocument
        Dim lngMax As Long

        DS = New DataSet

        MakeConnect()

        Try
            SqlCom = New SqlCommand
            SqlParam = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                If BoolFactory = True Then
                    .CommandText = "RFactoryCostingRet"
                Else
                    .CommandText = "RPreCostingRet"
                End If
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlCom.Parameters.Add("@CostNo", Val(lngCostno))

            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)

            DisposeConnect()

            Return DS

        Catch exp As Exception

        End Try
    End Function

    ''' <summary>
    ''' Records an amendment to a pre-costing through KpreCostAmend and returns the amendment number
    ''' the procedure writes back. No transaction is used, so the procedure's own work is the whole
    ''' unit. On any exception the function ends without a Return and the result is Nothing.
    ''' </summary>
    <WebMethod(Description:="preCost Amendment Save")> _
    Public Function PreCostAmend(ByVal lngCostno As Integer, ByVal StrReason As String, ByVal strAmendby As String) As String

        Dim SqlCom As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim AmendNo As SqlParameter

        DS = New DataSet

        MakeConnect()

        Dim lngMax As Long
        Try

            SqlCom = New SqlCommand
            SqlParam = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "KpreCostAmend"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlCom.Parameters.Add("@CostNo", Val(lngCostno))
            SqlParam = SqlCom.Parameters.Add("@Amendby", Trim(strAmendby))
            SqlParam = SqlCom.Parameters.Add("@AmendReason", Trim(StrReason))
            ' @AmendNo starts at 0 and is declared InputOutput Int, so the procedure can overwrite
            ' it. After ExecuteNonQuery its Value holds the new number, such as 3, which Option
            ' Strict Off lets the function return as the string "3".
            AmendNo = SqlCom.Parameters.Add("@AmendNo", 0)
            AmendNo.Direction = ParameterDirection.InputOutput
            AmendNo.SqlDbType = SqlDbType.Int
            SqlCom.ExecuteNonQuery()

            DisposeConnect()

            Return AmendNo.Value


        Catch exp As Exception

        End Try

    End Function


    ''' <summary>
    ''' Mirrors PreCostAmend for factory costings: the same parameters go to KFactoryCostAmend, and
    ''' the amendment number comes back through the same InputOutput parameter.
    ''' </summary>
    <WebMethod(Description:="FactoryCost Amendment Save")> _
    Public Function FactoryCostAmend(ByVal lngCostno As Integer, ByVal StrReason As String, ByVal strAmendby As String) As String

        Dim SqlCom As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim AmendNo As SqlParameter

        DS = New DataSet

        MakeConnect()

        Dim lngMax As Long
        Try

            SqlCom = New SqlCommand
            SqlParam = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "KFactoryCostAmend"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlCom.Parameters.Add("@CostNo", Val(lngCostno))
            ' The author and reason are trimmed before sending, so leading or trailing spaces
            ' never reach the procedure.
            SqlParam = SqlCom.Parameters.Add("@Amendby", Trim(strAmendby))
            SqlParam = SqlCom.Parameters.Add("@AmendReason", Trim(StrReason))
            AmendNo = SqlCom.Parameters.Add("@AmendNo", 0)
            AmendNo.Direction = ParameterDirection.InputOutput
            AmendNo.SqlDbType = SqlDbType.Int
            SqlCom.ExecuteNonQuery()

            DisposeConnect()

            Return AmendNo.Value


        Catch exp As Exception

        End Try

    End Function




End Class
