Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.VisualBasic

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "DC In Update Q51"

    'To Retrive DCINUpdate Grid Filter
    Public Function DCINUpdDtl(ByVal lngDcNO As Long, ByVal Type As Integer) As XmlDocument
        ' Runs kPDCInUpdate for one DC-in number and mode, using SqlCon and sqlTran as the caller
        ' left them; it neither opens nor closes anything itself. Any exception is swallowed, and
        ' the function then returns Nothing. It carries no WebMethod attribute, so only code in
        ' the class reaches it.
        Dim Sqlcom As SqlCommand
        Dim Sqlpara As New SqlParameter
        Dim xmldoc As XmlDocument
        Dim no As Long
        DS = New DataSet
        Try
            Sqlcom = New SqlCommand
            Sqlpara = New SqlParameter
            With Sqlcom
                .Connection = SqlCon
                .CommandText = "kPDCInUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            Sqlpara = Sqlcom.Parameters.Add("@DcInNO", Val(lngDcNO))
            ' The mode is sent as a number through Val, so the parameter is inferred as Float.
            Sqlpara = Sqlcom.Parameters.Add("@IntType", Val(Type))
            SqlDataAdap = New SqlDataAdapter(Sqlcom)
            ' Fill overwrites the class-level DS, so a caller holding DS from an earlier fill
            ' loses that content.
            SqlDataAdap.Fill(DS)

            xmldoc = New XmlDocument()
            xmldoc = GetXMLDoc(DS)

            Return xmldoc
        Catch ex As Exception
        End Try


    End Function

    ''' <summary>
    ''' Reads one DC-in record by number through KPDCINEdit and returns it as XML. The inner Finally
    ''' closes the connection even if Fill fails, and the outer handler rethrows the error
    ''' unchanged.
    ''' </summary>
    <WebMethod(Description:="Process DC IN Edit")> Public Function PDCINEdit(ByVal lngDcNO As Long) As XmlDocument

        Dim Sqlcom As SqlCommand
        Dim Sqlpara As New SqlParameter
        Dim xmldoc As XmlDocument
        DS = New DataSet

        MakeConnect()
        Try
            Sqlcom = New SqlCommand
            Sqlpara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With Sqlcom
                .Connection = SqlCon
                .CommandText = "KPDCINEdit"
                .CommandType = CommandType.StoredProcedure
            End With

            Sqlpara = Sqlcom.Parameters.Add("@DcINNO", Val(lngDcNO))

            SqlDataAdap = New SqlDataAdapter(Sqlcom)
            ' DisposeConnect sits in its own Finally, so it runs whether Fill succeeds or throws.
            ' The XML conversion afterwards needs only the DataSet.
            Try
                SqlDataAdap.Fill(DS)
            Finally
                DisposeConnect()
            End Try
            xmldoc = New XmlDocument()
            xmldoc = GetXMLDoc(DS)

            Return xmldoc

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region "Process DCIN ADD New"

    ''' <summary>
    ''' Loads data for a new DC-in from a PO number through KGPDCINNew. It uses the same
    ''' close-then-convert flow and rethrow as PDCINEdit.
    ''' </summary>
    <WebMethod(Description:="Process DC IN")> Public Function GPDCINNew(ByVal lngPONO As Long) As XmlDocument
        Dim Sqlcom As SqlCommand
        Dim Sqlpara As New SqlParameter
        Dim xmldoc As XmlDocument
        DS = New DataSet
        MakeConnect()
        Try
            Sqlcom = New SqlCommand
            Sqlpara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With Sqlcom
                .Connection = SqlCon
                .CommandText = "KGPDCINNew"
                .CommandType = CommandType.StoredProcedure
            End With
            Sqlpara = Sqlcom.Parameters.Add("@PONO", Val(lngPONO))

            SqlDataAdap = New SqlDataAdapter(Sqlcom)
            Try
                SqlDataAdap.Fill(DS)
            Finally
                DisposeConnect()
            End Try

            xmldoc = New XmlDocument()
            xmldoc = GetXMLDoc(DS)

            Return xmldoc
        Catch ex As Exception
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Saves a DC-in header with kGPDCInhdrsave and its rows with kGPDCInDtlSave inside one
    ''' transaction, calling GDCINUpdDtl with 0 before and 1 after. It returns the DC-in number as
    ''' text, or the SqlException message after rolling everything back.
    ''' </summary>
    <WebMethod(Description:="PROCESS DCIN Save")> Public Function ProdDCInSave(ByVal xmldoc As XmlDocument) As String
        Dim NODCOUT As Integer
        Dim Sqlcom As SqlCommand
        Dim Sqlpara As New SqlParameter
        Dim DsTemp As DataSet
        ' DsTemp is a local, so GDCINUpdDtl refilling the class-level DS does not disturb the rows
        ' being saved.
        DsTemp = New DataSet("tblDc")
        DsTemp = RetDataSet(xmldoc)
        MakeConnect()

        ' sqlTran must be set before GDCINUpdDtl runs, because that function attaches the same
        ' field to its own command.
        sqlTran = SqlCon.BeginTransaction()
        Dim SqlparaDcNo As SqlParameter
        Try
            If DsTemp.Tables.Count <> 0 Then
                Sqlcom = New SqlCommand
                Sqlpara = New SqlParameter
                With Sqlcom
                    .Connection = SqlCon
                    .CommandText = "kGPDCInhdrsave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                Dim dr As DataRow
                dr = DsTemp.Tables("tblDcHdr").Rows(0)
                ' This parameter is in/out: it is sent as the row's DcInNo and, for a new
                ' document, read back after execution. Int overrides the Float that would be
                ' inferred from Val.
                SqlparaDcNo = Sqlcom.Parameters.Add("@DcInNo", Val(dr("DcInNo")))
                SqlparaDcNo.Direction = ParameterDirection.InputOutput
                SqlparaDcNo.SqlDbType = SqlDbType.Int
                Sqlpara = Sqlcom.Parameters.Add("@sDCInNo", Trim(dr("sDcInNo")))
                Sqlpara = Sqlcom.Parameters.Add("@Finyear", Val(dr("Finyear")))
                Sqlpara = Sqlcom.Parameters.Add("@VendorId", Val(dr("VendorID")))
                Sqlpara = Sqlcom.Parameters.Add("@DcInDt", Trim(dr("DcInDt")))
                Sqlpara = Sqlcom.Parameters.Add("@Remarks", Trim(dr("Remarks")))
                Sqlpara = Sqlcom.Parameters.Add("@companyId", Val(dr("CompanyId")))
                Sqlpara = Sqlcom.Parameters.Add("@UserID", Val(dr("UserID")))
                Sqlpara = Sqlcom.Parameters.Add("@ProcessID", Val(dr("ProcessID")))

                Sqlpara = Sqlcom.Parameters.Add("@Type", Trim(dr("Type")))
                Sqlpara = Sqlcom.Parameters.Add("@CurrUnit", Val(dr("CurrUnit")))
                Sqlpara = Sqlcom.Parameters.Add("@CType", Trim(dr("cType")))

                Sqlpara = Sqlcom.Parameters.Add("@OpType", Trim(dr("OpType")))

                ' For any OpType other than "New", GDCINUpdDtl runs with 0 inside the same
                ' transaction before the header is rewritten. A later failure therefore rolls that
                ' step back too.
                If Trim(dr("OpType")) <> "New" Then
                    NODCOUT = Val(dr("DcINNo"))
                    GDCINUpdDtl(NODCOUT, 0)
                End If

                Sqlcom.ExecuteNonQuery()
                If Trim(dr("OpType")) = "New" Then
                    ' The value read back from @DcInNo is stored in the Integer NODCOUT, and every
                    ' detail row below uses it.
                    NODCOUT = SqlparaDcNo.Value
                End If
                dr = Nothing
                Dim dtDtl As DataTable
                Dim i As Integer
                'Footer
                Try
                    ' A missing tblDcDtl yields Nothing from the lookup. The
                    ' NullReferenceException is caught, and the save continues to the closing
                    ' update and the commit.
                    If DsTemp.Tables("tblDcDtl").Rows.Count <> 0 Then
                        dtDtl = DsTemp.Tables("tblDcDtl")
                        For i = 0 To dtDtl.Rows.Count - 1
                            Sqlcom = New SqlCommand
                            Sqlpara = New SqlParameter
                            With Sqlcom
                                .Connection = SqlCon
                                .CommandText = "kGPDCInDtlSave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With

                            ' Rows are keyed by NODCOUT, while PoNo, SlNo and sDcOutNo are taken
                            ' from each row.
                            Sqlpara = Sqlcom.Parameters.Add("@DcInNo", Val(NODCOUT))

                            Sqlpara = Sqlcom.Parameters.Add("@DcInSLNO", Trim(dtDtl.Rows(i)("DcInSLNO")))

                            Sqlpara = Sqlcom.Parameters.Add("@sDcOutNO", Trim(dtDtl.Rows(i)("SDcOutNo")))
                            Sqlpara = Sqlcom.Parameters.Add("@PoNo", Val(dtDtl.Rows(i)("PoNo")))
                            Sqlpara = Sqlcom.Parameters.Add("@SlNo", Val(dtDtl.Rows(i)("SlNo")))
                            Sqlpara = Sqlcom.Parameters.Add("@DcQty", Val(dtDtl.Rows(i)("DcQty")))
                            Sqlpara = Sqlcom.Parameters.Add("@RetQty", Val(dtDtl.Rows(i)("RetQty")))
                            Sqlpara = Sqlcom.Parameters.Add("@Unit", Trim(dtDtl.Rows(i)("Unit")))

                            Sqlpara = Sqlcom.Parameters.Add("@OpType", Trim(dtDtl.Rows(i)("OpType")))
                            Sqlcom.ExecuteNonQuery()

                        Next
                        dtDtl = Nothing
                    End If
                Catch ex As System.NullReferenceException
                End Try
                ' This call runs for every operation except Delete. A deleted DC-in therefore gets
                ' only the earlier call with 0, and a new one gets only this call with 1.
                If Trim(DsTemp.Tables("tblDcHdr").Rows(0)("OpType")) <> "Delete" Then
                    GDCINUpdDtl(NODCOUT, 1)
                End If
            End If

            ' The result is set before Commit. If Commit throws a SqlException, the Catch replaces
            ' the result with the message, so a number is returned only after a successful commit.
            ProdDCInSave = NODCOUT
            sqlTran.Commit()

        Catch ex As SqlException
            ' Undoes the header, the rows and both GDCINUpdDtl calls made so far.
            sqlTran.Rollback()
            ProdDCInSave = ex.Message
        Finally
            ' Clearing sqlTran in Finally means the shared field does not outlive this call.
            Sqlcom = Nothing
            sqlTran = Nothing
            Sqlpara = Nothing
            DisposeConnect()
        End Try
    End Function

#End Region

#Region "Garment DC In Update"

    ''' <summary>
    ''' Runs kGPDCInUpdate on SqlCon within sqlTran as the caller set them. ProdDCInSave calls it
    ''' with Type 0 before changing a DC-in and with 1 after. Unlike DCINUpdDtl, it rethrows, so a
    ''' SqlException here reaches the rollback in ProdDCInSave.
    ''' </summary>
    Function GDCINUpdDtl(ByVal lngDcNO As Long, ByVal Type As Integer) As XmlDocument
        Dim Sqlcom As SqlCommand
        Dim Sqlpara As New SqlParameter
        Dim xmldoc As XmlDocument
        Dim no As Long
        DS = New DataSet
        Try
            Sqlcom = New SqlCommand
            Sqlpara = New SqlParameter
            With Sqlcom
                .Connection = SqlCon
                .CommandText = "kGPDCInUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            Sqlpara = Sqlcom.Parameters.Add("@DcInNO", Val(lngDcNO))
            Sqlpara = Sqlcom.Parameters.Add("@IntType", Val(Type))
            SqlDataAdap = New SqlDataAdapter(Sqlcom)
            ' Fill replaces the class-level DS. ProdDCInSave ignores the XML that this function
            ' returns.
            SqlDataAdap.Fill(DS)

            xmldoc = New XmlDocument()
            xmldoc = GetXMLDoc(DS)

            Return xmldoc
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region "Gpd"
    <WebMethod(Description:="Garment Process DC IN Edit")> Public Function GPDCINEdit(ByVal lngDcNO As Long, ByVal strType As Long) As XmlDocument

        Dim Sqlcom As SqlCommand
        Dim Sqlpara As New SqlParameter
        Dim xmldoc As XmlDocument
        DS = New DataSet

        MakeConnect()
        Try
            Sqlcom = New SqlCommand
            Sqlpara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With Sqlcom
                .Connection = SqlCon
                .CommandText = "KGPDCINEdit"
                .CommandType = CommandType.StoredProcedure
            End With

            Sqlpara = Sqlcom.Parameters.Add("@DcINNO", Val(lngDcNO))
            Sqlpara = Sqlcom.Parameters.Add("@strType", Val(strType))
            SqlDataAdap = New SqlDataAdapter(Sqlcom)
            Try
                SqlDataAdap.Fill(DS)
            Finally
                DisposeConnect()
            End Try
            xmldoc = New XmlDocument()
            xmldoc = GetXMLDoc(DS)

            Return xmldoc

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region "Fabric Receipt"

    ''' <summary>
    ''' Loads receipt data for a PO through kFabRecptNew. RecType is trimmed before it is sent, and
    ''' WithAllow goes through Val as a Double. The connection closes in the inner Finally, and
    ''' errors are rethrown.
    ''' </summary>
    <WebMethod(Description:="Fabric New Retrieve")> Public Function FabRetNew(ByVal lngPONO As Long, ByVal RecType As String, ByVal WithAllow As Double) As XmlDocument
        Dim Sqlcom As SqlCommand
        Dim Sqlpara As New SqlParameter
        Dim xmldoc As XmlDocument
        DS = New DataSet
        MakeConnect()
        Try
            Sqlcom = New SqlCommand
            Sqlpara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With Sqlcom
                .Connection = SqlCon
                .CommandText = "kFabRecptNew"
                .CommandType = CommandType.StoredProcedure
            End With
            Sqlpara = Sqlcom.Parameters.Add("@PONO", Val(lngPONO))
            Sqlpara = Sqlcom.Parameters.Add("@Type", Trim(RecType))
            Sqlpara = Sqlcom.Parameters.Add("@WithAllow", Val(WithAllow))
            SqlDataAdap = New SqlDataAdapter(Sqlcom)
            Try
                SqlDataAdap.Fill(DS)
            Finally
                DisposeConnect()
            End Try

            xmldoc = New XmlDocument()
            xmldoc = GetXMLDoc(DS)

            Return xmldoc
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

End Class
