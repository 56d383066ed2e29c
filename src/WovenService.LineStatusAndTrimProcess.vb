Imports System.Web.Mail
Imports System.Web.Services
Imports System.Xml
Imports System.Math
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Runs the line-status procedure for one unit, month and year and returns its result sets as
    ''' XML. DS is a shared field of the partial class, and it is reset here so that rows from an
    ''' earlier call are not mixed into this result.
    ''' </summary>
    <WebMethod(Description:="Unit Details to Get")> _
    Public Function LineStatusRet(ByVal lngUnitid As Long, ByVal MonthNumber As Integer, ByVal yerNumber As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim objParam As New SqlParameter
        DS = New DataSet()
        ' MakeConnect runs before the Try block, so if it throws, the Finally block and its
        ' DisposeConnect are never reached.
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            objParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "vGetLineStatus "
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val turns each numeric argument into a Double, so these parameters reach the server
            ' typed as float. The names must match the procedure's own parameter names, which
            ' differ from procedure to procedure (here @MonthNum, elsewhere @Mnth or @PlanMonth).
            objParam = SqlCmd.Parameters.Add("@Unitid", Val(lngUnitid))
            objParam = SqlCmd.Parameters.Add("@MonthNum", Val(MonthNumber))
            objParam = SqlCmd.Parameters.Add("@YearNum", Val(yerNumber))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            ' Fill adds one table to DS for each result set the procedure returns. A procedure
            ' that returns no rows still leaves DS as the data set handed to GetXMLDoc.
            SqlDataAdap.Fill(DS)
            Dim objXMLDoc As New XmlDocument()
            objXMLDoc = GetXMLDoc(DS)
            Return objXMLDoc
        Catch ex As Exception
            ' Throw without an argument rethrows the same exception with its stack trace intact,
            ' and Finally still runs on the way out.
            Throw
        Finally
            ' Finally runs after Return as well, so DisposeConnect is called whether the XML was
            ' built or an exception was rethrown.
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Returns operator performance for one unit, operator, month, year and line through
    ''' vGetOptrPerform. lngLineid is an Integer despite its prefix, and all five values pass
    ''' through Val like the others.
    ''' </summary>
    <WebMethod(Description:="Operator Performance to Get")> _
    Public Function OptrPerformRet(ByVal lngUnitid As Long, ByVal lngOptrid As Long, ByVal MonthNumber As Integer, ByVal yerNumber As Integer, ByVal lngLineid As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim objParam As New SqlParameter
        DS = New DataSet()
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            objParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "vGetOptrPerform"
                .CommandType = CommandType.StoredProcedure
            End With
            objParam = SqlCmd.Parameters.Add("@Unitid", Val(lngUnitid))
            objParam = SqlCmd.Parameters.Add("@Optrid", Val(lngOptrid))
            objParam = SqlCmd.Parameters.Add("@Mnth", Val(MonthNumber))
            objParam = SqlCmd.Parameters.Add("@Yer", Val(yerNumber))
            objParam = SqlCmd.Parameters.Add("@lineid", Val(lngLineid))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim objXMLDoc As New XmlDocument()
            objXMLDoc = GetXMLDoc(DS)
            Return objXMLDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
    <WebMethod(Description:="Unit Details to Get")> _
    Public Function UnitStatusRet(ByVal lngUnitid As Long, ByVal MonthNumber As Integer, ByVal yerNumber As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim objParam As New SqlParameter
        DS = New DataSet()
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            objParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "vGetUnitStatus"
                .CommandType = CommandType.StoredProcedure
            End With
            objParam = SqlCmd.Parameters.Add("@Unitid", Val(lngUnitid))
            objParam = SqlCmd.Parameters.Add("@PlanMonth", Val(MonthNumber))
            objParam = SqlCmd.Parameters.Add("@Yer", Val(yerNumber))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim objXMLDoc As New XmlDocument()
            objXMLDoc = GetXMLDoc(DS)
            Return objXMLDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Reads grey quantities for one order through KTrimGreyClubQty, filtered by a numeric type and
    ''' a condition string.
    ''' </summary>
    <WebMethod(Description:="Grey Fill Order Qty")> _
    Public Function TrimGreyFillOrderDtl(ByVal lngOrderID As Long, ByVal Type As Integer, ByVal strcond As String, ByVal strType As String) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim objParam As New SqlParameter
        DS = New DataSet()
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            objParam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "KTrimGreyClubQty"
                .CommandType = CommandType.StoredProcedure
            End With
            objParam = SqlCmd.Parameters.Add("@OrderID", Val(lngOrderID))
            objParam = SqlCmd.Parameters.Add("@Type", Val(Type))
            ' Trim from Microsoft.VisualBasic returns an empty string for a Nothing argument, so
            ' @strCond is sent as text even when no condition is passed.
            objParam = SqlCmd.Parameters.Add("@strCond", Trim(strcond))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim objXMLDoc As New XmlDocument()
            objXMLDoc = GetXMLDoc(DS)
            Return objXMLDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Runs the close procedure for one order and returns any result sets it produces as XML. No
    ''' Transaction is set on the command, so whatever the procedure changes is not wrapped in a
    ''' transaction from this method.
    ''' </summary>
    <WebMethod(Description:="Update Close")> _
    Public Function ProcessUpdateClose(ByVal lngOrderID As Long, ByVal intType As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim objParam As New SqlParameter
        DS = New DataSet()
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            objParam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "KProcessUpdateClose"
                .CommandType = CommandType.StoredProcedure
            End With
            objParam = SqlCmd.Parameters.Add("@OrderID", Val(lngOrderID))
            objParam = SqlCmd.Parameters.Add("@IntType", Val(intType))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim objXMLDoc As New XmlDocument()
            objXMLDoc = GetXMLDoc(DS)
            Return objXMLDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Reads trim-process data for one purchase order number through KTrimProcRet, using the same
    ''' connect, fill, convert and dispose order as the methods above.
    ''' </summary>
    <WebMethod(Description:="Trim Process Retrieve")> _
    Public Function KTrimProcRet(ByVal lngPONO As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim objParam As New SqlParameter
        DS = New DataSet()
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            objParam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "KTrimProcRet"
                .CommandType = CommandType.StoredProcedure
            End With
            objParam = SqlCmd.Parameters.Add("@PONO", Val(lngPONO))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim objXMLDoc As New XmlDocument()
            objXMLDoc = GetXMLDoc(DS)
            Return objXMLDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
    <WebMethod(Description:="Trim Process Retrieve")> _
    Public Function KTrimProcCombRet(ByVal lngPONO As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim objParam As New SqlParameter
        DS = New DataSet()
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            objParam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "KTrimCombbProcRet"
                .CommandType = CommandType.StoredProcedure
            End With
            objParam = SqlCmd.Parameters.Add("@PONO", Val(lngPONO))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim objXMLDoc As New XmlDocument()
            objXMLDoc = GetXMLDoc(DS)
            Return objXMLDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
End Class
