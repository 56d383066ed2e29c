Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Security


Imports System


Imports System.Web.Mail
Partial Public Class WovenService
    Inherits System.Web.Services.WebService


#Region "Fabric General QcPass  Print"
    ''' <summary>
    ''' Runs Sh_KFabGenQCPrint for one QC-pass number and returns its result sets as XML. Every
    ''' method in this class follows the same steps: connect, fill DS from one stored procedure,
    ''' release the connection, then convert DS with GetXMLDoc.
    ''' </summary>
    <WebMethod(Description:="Fabric General QcPass Print")> _
    Public Function MultiPOFabGenQcPrint(ByVal lngQcNo As Long, ByVal QcType As String) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter
        ' A fresh DataSet for each call, so tables from an earlier request never end up in this
        ' document.
        DS = New DataSet

        ' This is outside the Try, so an exception raised while connecting is not caught by the
        ' Catch below. It reaches the caller as a SOAP fault.
        MakeConnect()
        ' Building the command, filling DS and converting it with GetXMLDoc all sit inside the
        ' Try. A failure in any of them, such as a missing procedure or a parameter the procedure
        ' rejects, goes through the Catch, which releases the connection before the error leaves
        ' the method.
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            ' SqlDataAdap, like DS and SqlCon, is not declared in this method. It is reassigned
            ' here and again once the command is built, so a value left in it by another method is
            ' never read.
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                ' The command runs on the connection that MakeConnect prepared, so MakeConnect
                ' must already have run, as it has above.
                .Connection = SqlCon
                .CommandText = "Sh_KFabGenQCPrint"
                ' With StoredProcedure, CommandText holds only the procedure name and parameters
                ' are bound by name. The names added below must therefore match the procedure's
                ' own parameter names, or Fill throws a SqlException.
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val turns the Long into a Double, and this Add overload infers the SQL type from
            ' that value, so the number is sent as a float (12345 becomes 12345.0). Values above
            ' 2^53 (9,007,199,254,740,992) cannot be held exactly as a Double and are rounded
            ' before they are sent.
            SqlPara = SqlComm.Parameters.Add("@QcNO", Val(lngQcNo))
            ' Trim drops surrounding spaces, so " F " is sent as "F". A Nothing argument becomes
            ' an empty string, not NULL.
            SqlPara = SqlComm.Parameters.Add("@Type", Trim(QcType))
            ' This constructor makes SqlComm the adapter's SelectCommand, which is the command
            ' Fill executes.
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            ' Each result set the procedure returns becomes its own DataTable in DS (Table,
            ' Table1, ...), in the order returned. A number with no matching rows is not an error
            ' here; Fill simply reports zero rows.
            SqlDataAdap.Fill(DS)
            ' This must follow Fill. DS now holds the data in memory, so GetXMLDoc needs no open
            ' connection.
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            ' GetXMLDoc alone decides the shape of the returned XML. This method passes DS to it
            ' unchanged and adds nothing.
            objXmlDoc = GetXMLDoc(DS)
            ' ASMX serializes the returned XmlDocument into the SOAP response body as the
            ' operation's result.
            Return objXmlDoc
        Catch exp As Exception
            ' Releasing the connection here means that a failure in Fill or GetXMLDoc does not
            ' leave SqlCon held after the request ends.
            DisposeConnect()
            ' Throw with no operand rethrows the caught exception itself, with its original stack
            ' trace, so the client sees the database or conversion error as raised.
            Throw
        End Try

    End Function
#End Region

#Region "Fabric General QcPass  Takka  Print"
    ''' <summary>
    ''' Takka print of the general fabric QC pass for lngQcNo, using the same steps as
    ''' MultiPOFabGenQcPrint.
    ''' </summary>
    <WebMethod(Description:="Fabric General QcPass  Takka Print")> _
    Public Function MultiPOFabGenQcPrintTakka(ByVal lngQcNo As Long, ByVal QcType As String) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter
        ' DS is shared with every other print method in this class. Each of them replaces it with
        ' an empty DataSet before filling it.
        DS = New DataSet

        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                ' This uses a different procedure from MultiPOFabGenQcPrint. Apart from that and
                ' the fixed @Type, the request is built the same way, so any difference between
                ' the two prints comes from what each procedure selects.
                .CommandText = "Sh_KFabGenQCPrintTakka"
                .CommandType = CommandType.StoredProcedure
            End With
            ' The QC number is sent as a float, as in every method here. No range or sign check is
            ' made, so zero or a negative number reaches the procedure unchanged.
            SqlPara = SqlComm.Parameters.Add("@QcNO", Val(lngQcNo))
            ' @Type is always "F" for this print, whereas MultiPOFabGenQcPrint sends the caller's
            ' trimmed value.
            SqlPara = SqlComm.Parameters.Add("@Type", "F")
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region

#Region "Fabric Regular  Takka  QcPass  Print"
    <WebMethod(Description:="Fabric Regular Takka QcPass Print")> _
    Public Function MultiPOFabRegQcPrintTakka(ByVal lngQcNo As Long, ByVal QcType As String) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet

        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                .CommandText = "KFabMultiQCPrintTakka"
                .CommandType = CommandType.StoredProcedure
            End With
            ' For lngQcNo = 250 the procedure receives 250.0 as a float, and SQL Server converts
            ' it to the procedure's declared parameter type. Because it starts as a Long, no
            ' fractional part can appear for values up to 2^53.
            SqlPara = SqlComm.Parameters.Add("@QcNO", Val(lngQcNo))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            ' If the procedure declares a further parameter that has no default, this Fill raises
            ' a SqlException. The Catch rethrows it after releasing the connection.
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region

#Region "Fabric Receipt Print"
    ''' <summary>
    ''' Fabric goods-receipt print for lngRecNo, from SH_KFabMultiRecPrint.
    ''' </summary>
    <WebMethod(Description:="Fabric Receipt Print")> _
    Public Function MultiPOFabRecPrint(ByVal lngRecNo As Long) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet

        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                .CommandText = "SH_KFabMultiRecPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            ' The receipt number is sent as @RecNO and, like the QC numbers, is converted to a
            ' Double by Val first.
            SqlPara = SqlComm.Parameters.Add("@RecNO", Val(lngRecNo))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            ' A receipt number that matches nothing still returns normally. The XML is then built
            ' from whatever empty result sets the procedure returned.
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region

#Region "Fabric Return Print"
    <WebMethod(Description:="Fabric Return Print")> _
    Public Function MultiPOFabRetPrint(ByVal lngRecNo As Long) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet

        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                .CommandText = "KFabMultiRetPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPara = SqlComm.Parameters.Add("@RecNO", Val(lngRecNo))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region


#Region "Trim Return Print"
    <WebMethod(Description:="Trim Return Print")> _
    Public Function MultiPOTRimRetPrint(ByVal lngRetNo As Long) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter

        DS = New DataSet
        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                .CommandText = "KTrimMultiRetPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            ' The parameter name is @RetNO, not @RecNO, so this call depends on KTrimMultiRetPrint
            ' declaring exactly that name.
            SqlPara = SqlComm.Parameters.Add("@RetNO", Val(lngRetNo))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region

#Region "Fabric General Return Print"
    ''' <summary>
    ''' Fabric general return print from Sh_KFabGenRetPrint. It takes a return number and a type
    ''' string, and both reach the procedure.
    ''' </summary>
    <WebMethod(Description:="Fabric General Return Print")> _
    Public Function MultiPOFabGenReturnPrint(ByVal lngRetNo As Long, ByVal REtType As String) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter

        DS = New DataSet
        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                .CommandText = "Sh_KFabGenRetPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            ' For lngRetNo = 42 the procedure receives 42.0 as @RetNO, together with the trimmed
            ' type string.
            SqlPara = SqlComm.Parameters.Add("@RetNO", Val(lngRetNo))
            ' Trimmed the same way as the QC type, so surrounding spaces never reach the procedure
            ' and Nothing arrives as an empty string.
            SqlPara = SqlComm.Parameters.Add("@Type", Trim(REtType))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region

#Region "Trim General Return Print"
    ''' <summary>
    ''' Trim general return print. It sends the same two parameters to the same procedure as
    ''' MultiPOFabGenReturnPrint, so the two methods return the same XML for the same number and
    ''' type.
    ''' </summary>
    <WebMethod(Description:="Trim General Return Print")> _
    Public Function MultiPOTrimGenReturnPrint(ByVal lngRetNo As Long, ByVal REtType As String) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter

        DS = New DataSet
        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                ' Sh_KFabGenRetPrint is called here too. Any difference between a trim and a
                ' fabric general return can therefore come only from the @Type value the caller
                ' supplies.
                .CommandText = "Sh_KFabGenRetPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPara = SqlComm.Parameters.Add("@RetNO", Val(lngRetNo))
            ' Trim removes surrounding spaces here as well, so "T " and "T" select the same rows.
            SqlPara = SqlComm.Parameters.Add("@Type", Trim(REtType))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region



#Region "Fabric Receipt Print"
    <WebMethod(Description:="Fabric Receipt Print")> _
    Public Function MultiQCFabRecPrint(ByVal lngQcNo As Long) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet

        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                ' This is the multi-QC fabric procedure. FabQcPrint sends the same @QcNO to
                ' kFabQcPrint instead.
                .CommandText = "KFabMultiQcPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPara = SqlComm.Parameters.Add("@QcNO", Val(lngQcNo))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region

#Region "Fabric Receipt Print"
    <WebMethod(Description:="Fabric Receipt Print")> _
    Public Function MultiQCTrimRecPrint(ByVal lngQcNo As Long) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet

        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                .CommandText = "KTrimMultiQcPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPara = SqlComm.Parameters.Add("@QcNO", Val(lngQcNo))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region

#Region "Fabric Receipt Print"
    <WebMethod(Description:="Fabric Receipt Print")> _
    Public Function MultiPOTrimRecPrint(ByVal lngRecNo As Long) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet

        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                .CommandText = "KTrimMultiRecPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPara = SqlComm.Parameters.Add("@RecNO", Val(lngRecNo))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region

#Region "Fabric QcPass Print"
    <WebMethod(Description:="Fabric QcPass Print")> _
    Public Function FabQcPrint(ByVal lngQcNo As Long) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet

        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                .CommandText = "kFabQcPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPara = SqlComm.Parameters.Add("@QcNO", Val(lngQcNo))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            ' Fill leaves SqlCon as it found it. If MakeConnect opened it, it stays open until
            ' DisposeConnect runs; if it was closed, Fill opens and closes it itself.
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region

#Region "Grey Fabric Issue Print"

    <WebMethod(Description:="Grey Fabric Issue Print")> _
    Public Function GreyFabIssuePrint(ByVal lngIssueNo As Long) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet

        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                .CommandText = "kFabGreyIssPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            ' For lngIssueNo = 1001 the procedure receives 1001.0, which is then converted to
            ' whatever type @IssueNO is declared with.
            SqlPara = SqlComm.Parameters.Add("@IssueNO", Val(lngIssueNo))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region

#Region "Trim Process Issue Print"
    ''' <summary>
    ''' Trim process issue print from KTrimGreyIssPrint, keyed by one issue number.
    ''' </summary>
    <WebMethod(Description:="Trim Process Issue Print")> _
    Public Function TrimProcessIssuePrint(ByVal lngIssueNo As Long) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet

        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                .CommandText = "KTrimGreyIssPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            ' The name is spelled @issueNO here but @IssueNO in the fabric issue methods. Whether
            ' the case matters depends on the collation that governs the procedure's parameter
            ' names.
            SqlPara = SqlComm.Parameters.Add("@issueNO", Val(lngIssueNo))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region

#Region "Fabric Issue Print"
    <WebMethod(Description:="Fabric Issue Print")> _
    Public Function FabIssuePrint(ByVal lngIssueNo As Long) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet

        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                .CommandText = "kFabIssPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPara = SqlComm.Parameters.Add("@IssueNO", Val(lngIssueNo))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            ' The connection is released on failure before the exception is rethrown, so the order
            ' of the next two lines matters.
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region

#Region "Fabric Return Print"
    <WebMethod(Description:="Fabric Return Print")> _
    Public Function FabRetPrint(ByVal lngRetNo As Long) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet

        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                .CommandText = "kFabRetPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPara = SqlComm.Parameters.Add("@RetNO", Val(lngRetNo))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            ' Each result set from kFabRetPrint becomes a table in DS in the order returned.
            ' GetXMLDoc receives them all at once.
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region

#Region "Trim Receipt Print"
    <WebMethod(Description:="Trim Receipt Print")> _
    Public Function TrimRecPrint(ByVal lngRecNo As Long) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet

        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                .CommandText = "kTrimRecPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPara = SqlComm.Parameters.Add("@RecNO", Val(lngRecNo))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region

#Region "Fabric QcPass Print"
    ''' <summary>
    ''' Trim QC-pass print. Its help-page description reads "Fabric QcPass Print", the same as
    ''' FabQcPrint's, but it calls kTrimQcPrint.
    ''' </summary>
    <WebMethod(Description:="Fabric QcPass Print")> _
    Public Function TrimQcPrint(ByVal lngQcNo As Long) As XmlDocument

        Dim SqlComm As New SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet

        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With SqlComm
                .Connection = SqlCon
                .CommandText = "kTrimQcPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPara = SqlComm.Parameters.Add("@QcNO", Val(lngQcNo))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            ' The connection is released before conversion, so GetXMLDoc works only from the rows
            ' already copied into DS.
            DisposeConnect()
            Dim objXmlDoc As New XmlDocument
            objXmlDoc = GetXMLDoc(DS)
            Return objXmlDoc
        Catch exp As Exception
            DisposeConnect()
            Throw
        End Try

    End Function
#End Region

End Class
