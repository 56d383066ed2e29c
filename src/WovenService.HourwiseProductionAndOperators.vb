' Wraps one stored procedure per web method, in two patterns. Read methods call MakeConnect, bind
' their arguments to a procedure on SqlCon, fill the DataSet field DS through the SqlDataAdap
' field, and return the XmlDocument built by GetXMLDoc. Save methods work the other way.
' RetDataSet turns the incoming XmlDocument into a local DataSet. The first row of its first table
' supplies the parameters, and a single ExecuteNonQuery runs inside a transaction kept in the
' sqlTran field. Every method ends with DisposeConnect in a Finally. Save methods return Nothing
' when they succeed and the SQL Server error text when a SqlException occurs.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Data.OleDb
Imports System.Data.SqlClient


Partial Public Class WovenService
    Inherits System.Web.Services.WebService


#Region "TimeStudyIE"

    ''' <summary>
    ''' Read methods share one shape: open, run one stored procedure, fill a new DataSet, return it
    ''' as XML. Any exception in the Try is passed on to the caller as an error.
    ''' </summary>
    <WebMethod(Description:="Hourwise to Get")> _
   Public Function TimeStudyRet(ByVal lngtimestudyid As Long) As XmlDocument
        Dim Sqlcmd As SqlCommand
        Dim Param As New SqlParameter
        Dim Xmldoc As XmlDocument

        ' DS is not declared in this method, so the read methods store their results in the same
        ' DataSet field. Each call replaces whatever an earlier call left there before filling it
        ' again.
        DS = New DataSet
        ' MakeConnect is called before the Try. If it throws, the Finally with DisposeConnect is
        ' never entered, and the exception goes straight to the caller.
        MakeConnect()
        Try
            Sqlcmd = New SqlCommand
            Param = New SqlParameter

            With Sqlcmd
                .Connection = SqlCon
                .CommandText = "VGetTimeandStudy"
                .CommandType = CommandType.StoredProcedure
            End With

            ' Val returns a Double, and Parameters.Add(name, value) infers the SQL type from the
            ' value it is given. The Long id therefore travels as a floating value: an id of 42 is
            ' sent as 42.0.
            Param = Sqlcmd.Parameters.Add("@timestudyid", Val(lngtimestudyid))
            SqlDataAdap = New SqlDataAdapter(Sqlcmd)
            ' Fill adds one table to DS for each result set the procedure returns, named Table,
            ' Table1 and so on. All of them are passed to GetXMLDoc.
            SqlDataAdap.Fill(DS)

            Xmldoc = New XmlDocument
            Xmldoc = GetXMLDoc(DS)

            Return Xmldoc
        Catch Ex As Exception
            Throw
        Finally
            ' Runs on both the return path and the error path, so the connection is
            ' released either way.
            DisposeConnect()
        End Try


    End Function

    <WebMethod(Description:="Hourwise to Get")> _
   Public Function MoveMachines(ByVal timestudyid As Long, ByVal Unitid As Integer, ByVal Lineid As Integer) As XmlDocument
        Dim Sqlcmd As SqlCommand
        Dim Param As New SqlParameter
        Dim Xmldoc As XmlDocument

        DS = New DataSet
        MakeConnect()
        Try
            Sqlcmd = New SqlCommand
            Param = New SqlParameter

            With Sqlcmd
                .Connection = SqlCon
                .CommandText = "vMoveMachines"
                .CommandType = CommandType.StoredProcedure
            End With

            ' All three arguments go through Val, so the Integer unit and line ids are also sent
            ' as Doubles. For example, Unitid 3 arrives as 3.0.
            Param = Sqlcmd.Parameters.Add("@timestudyid", Val(timestudyid))
            Param = Sqlcmd.Parameters.Add("@Unitid", Val(Unitid))
            Param = Sqlcmd.Parameters.Add("@Lineid", Val(Lineid))
            SqlDataAdap = New SqlDataAdapter(Sqlcmd)
            SqlDataAdap.Fill(DS)

            Xmldoc = New XmlDocument
            Xmldoc = GetXMLDoc(DS)

            Return Xmldoc
        Catch Ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try


    End Function

#End Region

#Region "Hourly"

    <WebMethod(Description:="Hourwise to Get")> _
   Public Function HourChatRet(ByVal lngwono As Long, ByVal lngunitid As Integer, ByVal Datevalue As String, ByVal Segment As String, ByVal Operationid As Integer) As XmlDocument
        Dim Sqlcmd As SqlCommand
        Dim Param As New SqlParameter
        Dim Xmldoc As XmlDocument

        DS = New DataSet
        MakeConnect()
        Try
            Sqlcmd = New SqlCommand
            Param = New SqlParameter

            With Sqlcmd
                .Connection = SqlCon
                .CommandText = "vGetHourWiseProdChat"
                .CommandType = CommandType.StoredProcedure
            End With

            Param = Sqlcmd.Parameters.Add("@wono", Val(lngwono))
            Param = Sqlcmd.Parameters.Add("@unitid", Val(lngunitid))
            ' Datevalue is bound as the caller's raw string, without trimming or parsing. Any
            ' conversion to a date therefore happens inside SQL Server or the procedure.
            Param = Sqlcmd.Parameters.Add("@Datevalue", Datevalue)
            ' Trim removes leading and trailing spaces, so a Segment of " A " is sent as "A".
            Param = Sqlcmd.Parameters.Add("@Segment", Trim(Segment))
            ' Trim on an Integer first converts it to a String, so @Operationid is sent as text
            ' (15 becomes "15"). By contrast, @wono and @unitid above are numeric because they go
            ' through Val.
            Param = Sqlcmd.Parameters.Add("@Operationid", Trim(Operationid))

            SqlDataAdap = New SqlDataAdapter(Sqlcmd)
            SqlDataAdap.Fill(DS)

            Xmldoc = New XmlDocument
            Xmldoc = GetXMLDoc(DS)

            Return Xmldoc
        Catch Ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try


    End Function
#End Region

#Region "Operator Details"
    <WebMethod(Description:="Operator Details to Get")> _
Public Function OptrDtlRet(ByVal lngUnitid As Long, ByVal lngOperationid As Integer, ByVal Style As String) As XmlDocument

        Dim Sqlcmd As SqlCommand
        Dim Param As New SqlParameter
        Dim Xmldoc As XmlDocument

        DS = New DataSet
        MakeConnect()
        Try
            Sqlcmd = New SqlCommand
            Param = New SqlParameter

            With Sqlcmd
                .Connection = SqlCon
                .CommandText = "vGetOptrDtl"
                .CommandType = CommandType.StoredProcedure
            End With

            ' The unit and operation ids are numeric through Val, while Style is the only text
            ' filter.
            Param = Sqlcmd.Parameters.Add("@Unitid", Val(lngUnitid))
            Param = Sqlcmd.Parameters.Add("@operationid", Val(lngOperationid))
            ' Trimming means "AB12 " and "AB12" bind the same value, so trailing spaces from a
            ' client field do not change the lookup.
            Param = Sqlcmd.Parameters.Add("@Style", Trim(Style))
            SqlDataAdap = New SqlDataAdapter(Sqlcmd)
            SqlDataAdap.Fill(DS)
            Xmldoc = New XmlDocument
            Xmldoc = GetXMLDoc(DS)

            Return Xmldoc
        Catch Ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function
#End Region

#Region "Garmnt Cost"

    <WebMethod(Description:="GarmentCost to Get")> _
   Public Function GarmentCostRet(ByVal lngwono As Long, ByVal lngunitid As Integer, ByVal lineid As Integer) As XmlDocument
        Dim Sqlcmd As SqlCommand
        Dim Param As New SqlParameter
        Dim Xmldoc As XmlDocument

        DS = New DataSet
        MakeConnect()
        Try
            Sqlcmd = New SqlCommand
            Param = New SqlParameter

            With Sqlcmd
                .Connection = SqlCon
                .CommandText = "vGetGarmentCost"
                .CommandType = CommandType.StoredProcedure
            End With

            ' Work order, unit and line all pass through Val, so each reaches the procedure as a
            ' Double rather than as Long or Integer.
            Param = Sqlcmd.Parameters.Add("@wono", Val(lngwono))
            Param = Sqlcmd.Parameters.Add("@unitid", Val(lngunitid))
            Param = Sqlcmd.Parameters.Add("@lineid", Val(lineid))
            SqlDataAdap = New SqlDataAdapter(Sqlcmd)
            SqlDataAdap.Fill(DS)

            Xmldoc = New XmlDocument
            Xmldoc = GetXMLDoc(DS)

            Return Xmldoc
        Catch Ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try


    End Function


#End Region

#Region "BalanceCutQty"

    <WebMethod(Description:="Hourwise to Get")> _
 Public Function BalanceCutQtyRet(ByVal lngwono As Long, ByVal lngunitid As Integer, _
                                    ByVal Style As String, ByVal Color As String, ByVal Size As String, ByVal Lotno As String, ByVal Tblno As String, ByVal Comid As Integer) As XmlDocument
        Dim Sqlcmd As SqlCommand
        Dim Param As New SqlParameter
        Dim Xmldoc As XmlDocument

        DS = New DataSet
        MakeConnect()
        Try
            Sqlcmd = New SqlCommand
            Param = New SqlParameter

            With Sqlcmd
                .Connection = SqlCon
                .CommandText = "vGetBalCutQty"
                .CommandType = CommandType.StoredProcedure
            End With

            ' The numeric keys go through Val as in the other read methods.
            Param = Sqlcmd.Parameters.Add("@wono", Val(lngwono))
            Param = Sqlcmd.Parameters.Add("@unitid", Val(lngunitid))
            ' The five text filters are bound exactly as received, without Trim, unlike the
            ' trimmed text in OptrDtlRet and HourwiseComProdRet. Any surrounding spaces are part
            ' of the value the procedure compares.
            Param = Sqlcmd.Parameters.Add("@Style", Style)
            Param = Sqlcmd.Parameters.Add("@Color", Color)
            Param = Sqlcmd.Parameters.Add("@Size", Size)
            Param = Sqlcmd.Parameters.Add("@Lotno", Lotno)
            Param = Sqlcmd.Parameters.Add("@Tblno", Tblno)
            ' Comid goes through Val like the ids, so it is sent as a Double.
            Param = Sqlcmd.Parameters.Add("@Comid", Val(Comid))

            SqlDataAdap = New SqlDataAdapter(Sqlcmd)
            SqlDataAdap.Fill(DS)

            Xmldoc = New XmlDocument
            Xmldoc = GetXMLDoc(DS)

            Return Xmldoc
        Catch Ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try


    End Function


#End Region

#Region "Com_Prod_Hourwise"

    <WebMethod(Description:="Hourwise Com_Production  to Get")> _
   Public Function HourwiseComProdRet(ByVal lngwono As Long, ByVal lngunitid As Integer, ByVal Datevalue As String, _
                                      ByVal Operationid As Integer, ByVal segment As String, ByVal color As String, _
                                      ByVal size As String) As XmlDocument
        Dim Sqlcmd As SqlCommand
        Dim Param As New SqlParameter
        Dim Xmldoc As XmlDocument


        DS = New DataSet
        MakeConnect()
        Try
            Sqlcmd = New SqlCommand
            Param = New SqlParameter

            With Sqlcmd
                .Connection = SqlCon
                .CommandText = "vGetHourWiseComProd "
                .CommandType = CommandType.StoredProcedure
            End With

            Param = Sqlcmd.Parameters.Add("@wono", Val(lngwono))
            Param = Sqlcmd.Parameters.Add("@unitid", Val(lngunitid))
            ' Datevalue is again bound untrimmed as a string.
            Param = Sqlcmd.Parameters.Add("@Datevalue", Datevalue)
            ' Operationid goes through Val and is numeric here, whereas HourChatRet sends the same
            ' argument as trimmed text.
            Param = Sqlcmd.Parameters.Add("@Operationid", Val(Operationid))
            ' segment, color and size are each trimmed before binding.
            Param = Sqlcmd.Parameters.Add("@Segment", Trim(segment))
            Param = Sqlcmd.Parameters.Add("@color", Trim(color))
            Param = Sqlcmd.Parameters.Add("@size", Trim(size))

            SqlDataAdap = New SqlDataAdapter(Sqlcmd)
            SqlDataAdap.Fill(DS)

            Xmldoc = New XmlDocument
            Xmldoc = GetXMLDoc(DS)

            Return Xmldoc
        Catch Ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try


    End Function

#End Region

#Region "Hourwise_Produclotion"

    <WebMethod(Description:="Hourwise to Get")> _
   Public Function HourwiseProdRet(ByVal lngwono As Long, ByVal lngunitid As Integer, ByVal Datevalue As String, ByVal Operationid As Integer, ByVal segment As String) As XmlDocument
        Dim Sqlcmd As SqlCommand
        Dim Param As New SqlParameter
        Dim Xmldoc As XmlDocument


        DS = New DataSet
        MakeConnect()
        Try
            Sqlcmd = New SqlCommand
            Param = New SqlParameter

            With Sqlcmd
                .Connection = SqlCon
                .CommandText = "vGetHourWiseProd"
                .CommandType = CommandType.StoredProcedure
            End With

            ' These are the same five parameters as HourwiseComProdRet without color and size,
            ' bound the same way: numbers through Val, the date string as given, and the segment
            ' trimmed.
            Param = Sqlcmd.Parameters.Add("@wono", Val(lngwono))
            Param = Sqlcmd.Parameters.Add("@unitid", Val(lngunitid))
            Param = Sqlcmd.Parameters.Add("@Datevalue", Datevalue)
            Param = Sqlcmd.Parameters.Add("@Operationid", Val(Operationid))
            Param = Sqlcmd.Parameters.Add("@Segment", Trim(segment))
            SqlDataAdap = New SqlDataAdapter(Sqlcmd)
            SqlDataAdap.Fill(DS)

            Xmldoc = New XmlDocument
            Xmldoc = GetXMLDoc(DS)

            Return Xmldoc
        Catch Ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try


    End Function

#End Region

#Region "Machine Type"

    <WebMethod(Description:="Machine Type Save")> _
    Public Function MachineTypeSave(ByVal XmlDoc As XmlDocument) As String
        Dim Sqlcmd As New SqlCommand, Param As SqlParameter
        ' DS here is a local that hides the DS field, so a save does not disturb the DataSet the
        ' read methods fill. Messages starts as Nothing and is assigned only in the Catch.
        Dim Messages As String, DS As New DataSet

        ' RetDataSet runs before the Try and before any connection exists. Any exception it raises
        ' reaches the caller without a connection or transaction being opened.
        DS = RetDataSet(XmlDoc)
        Try
            MakeConnect()
            ' The transaction is kept in the sqlTran field so the Catch can roll it back. The
            ' command must also be given the transaction through .Transaction, because SqlClient
            ' refuses to execute a command on a connection with a pending local transaction unless
            ' it is enlisted.
            sqlTran = SqlCon.BeginTransaction
            With Sqlcmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HMachineType"
                .Transaction = sqlTran
            End With

            ' Only the first row of the first table is read, and any further rows are ignored. An
            ' empty table makes Rows(0) throw, and that exception is not a SqlException, so it is
            ' not turned into a message.
            With DS.Tables(0).Rows(0)
                Param = Sqlcmd.Parameters.Add("@Machine", Trim(.Item("Machine")))
                ' Val reads the leading number of the text: "12" becomes 12, and an empty string
                ' becomes 0.
                Param = Sqlcmd.Parameters.Add("@MachineId", Val(.Item("MachineId")))
                Param = Sqlcmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                Param = Sqlcmd.Parameters.Add("@Table", Trim(.Item("Table")))
                Sqlcmd.ExecuteNonQuery()
            End With

            ' Commit is reached only if ExecuteNonQuery returned without throwing, so the
            ' procedure's changes are kept only on success.
            sqlTran.Commit()

        Catch Ex As SqlException

            ' Only a SqlException is converted: the transaction is rolled back and its message
            ' becomes the return value. Any other exception, such as ArgumentException from a
            ' column name missing in the row, leaves the method as an error after the Finally
            ' runs.
            sqlTran.Rollback()
            Messages = Ex.Message
        Finally
            DisposeConnect()
            Sqlcmd = Nothing
        End Try
        ' This returns Nothing after a successful commit and the error text after a rollback, so
        ' callers detect success by checking for Nothing.
        Return Messages
    End Function
#End Region

#Region "Operation"
    <WebMethod(Description:="Operation Save")> _
    Public Function OperationSave(ByVal XmlDoc As XmlDocument) As String
        Dim Sqlcmd As New SqlCommand, Param As SqlParameter
        Dim Messages As String, DS As New DataSet

        DS = RetDataSet(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With Sqlcmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HOperationSave"
                .Transaction = sqlTran
            End With

            ' As in MachineTypeSave, only the first row of the first table supplies values.
            With DS.Tables(0).Rows(0)
                ' Every value is bound as trimmed text, including OperationID and the quantities,
                ' rates, staff counts and wages. SQL Server converts each one to the procedure's
                ' parameter type, so a Qty60 of " 25 " arrives as "25". Text that cannot be
                ' converted raises a SqlException, which becomes the returned message.
                Sqlcmd.Parameters.Add("@OperationID", Trim(.Item("OperationID")))
                Sqlcmd.Parameters.Add("@OprGroup", Trim(.Item("OprGroup")))
                Sqlcmd.Parameters.Add("@OprSubgroup", Trim(.Item("OprSubgroup")))
                Sqlcmd.Parameters.Add("@Operation", Trim(.Item("Operation")))
                Sqlcmd.Parameters.Add("@Qty60", Trim(.Item("Qty60")))
                Sqlcmd.Parameters.Add("@Rate60", Trim(.Item("Rate60")))
                Sqlcmd.Parameters.Add("@Qty70", Trim(.Item("Qty70")))
                Sqlcmd.Parameters.Add("@Rate70", Trim(.Item("Rate70")))
                Sqlcmd.Parameters.Add("@Qty80", Trim(.Item("Qty80")))
                Sqlcmd.Parameters.Add("@Rate80", Trim(.Item("Rate80")))
                Sqlcmd.Parameters.Add("@Qty90", Trim(.Item("Qty90")))
                Sqlcmd.Parameters.Add("@Rate90", Trim(.Item("Rate90")))
                Sqlcmd.Parameters.Add("@Qty100", Trim(.Item("Qty100")))
                Sqlcmd.Parameters.Add("@Rate100", Trim(.Item("Rate100")))
                Sqlcmd.Parameters.Add("@STM", Trim(.Item("STM")))
                Sqlcmd.Parameters.Add("@MachineID", Trim(.Item("MachineID")))
                Param = Sqlcmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                Sqlcmd.Parameters.Add("@TailorNos", Trim(.Item("TailorNos")))
                Sqlcmd.Parameters.Add("@HelperNos", Trim(.Item("HelperNos")))
                Sqlcmd.Parameters.Add("@CheckerNos", Trim(.Item("CheckerNos")))
                Sqlcmd.Parameters.Add("@Helperwages", Trim(.Item("Helperwages")))
                Sqlcmd.Parameters.Add("@TailorWages", Trim(.Item("TailorWages")))
                Sqlcmd.Parameters.Add("@CheckerWages", Trim(.Item("CheckerWages")))

                ' A single execution saves the whole row; the procedure alone decides from OpType
                ' how the values are applied.
                Sqlcmd.ExecuteNonQuery()
            End With

            sqlTran.Commit()

        Catch Ex As SqlException

            sqlTran.Rollback()
            Messages = Ex.Message
        Finally
            DisposeConnect()
            Sqlcmd = Nothing
        End Try
        Return Messages
    End Function
#End Region

#Region "Employee Master"
    <WebMethod(Description:="Employee Master Save")> _
    Public Function EmployeeMasterSave(ByVal XmlDoc As XmlDocument) As String
        Dim Sqlcmd As New SqlCommand, Param As SqlParameter
        Dim Messages As String, DS As New DataSet

        DS = RetDataSet(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With Sqlcmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "vEmployeeMaster"
                .Transaction = sqlTran
            End With

            ' As in the other save methods, only the first row of the first table is used.
            With DS.Tables(0).Rows(0)
                Param = Sqlcmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                ' Empid is the only value sent through Val, so it is numeric, with an empty value
                ' becoming 0. Gross and Unitid are bound as trimmed text.
                Param = Sqlcmd.Parameters.Add("@Empid", Val(.Item("Empid")))
                Param = Sqlcmd.Parameters.Add("@Empcode", Trim(.Item("Empcode")))
                Param = Sqlcmd.Parameters.Add("@EmpName", Trim(.Item("EmpName")))
                ' The row is read with the name "Fathersname". DataRow lookup by name falls back
                ' to a case-insensitive match, so a column spelled FathersName in the incoming XML
                ' is still found.
                Param = Sqlcmd.Parameters.Add("@FathersName", Trim(.Item("Fathersname")))
                Param = Sqlcmd.Parameters.Add("@Sex", Trim(.Item("Sex")))
                Param = Sqlcmd.Parameters.Add("@Designation", Trim(.Item("Designation")))
                Param = Sqlcmd.Parameters.Add("@Category", Trim(.Item("Category")))
                Param = Sqlcmd.Parameters.Add("@Gross", Trim(.Item("Gross")))
                Param = Sqlcmd.Parameters.Add("@Grade", Trim(.Item("Grade")))
                Param = Sqlcmd.Parameters.Add("@Unitid", Trim(.Item("Unitid")))
                ' Commit, rollback and the returned message follow the same path as in
                ' MachineTypeSave.
                Sqlcmd.ExecuteNonQuery()
            End With

            sqlTran.Commit()

        Catch Ex As SqlException

            sqlTran.Rollback()
            Messages = Ex.Message
        Finally
            DisposeConnect()
            Sqlcmd = Nothing
        End Try
        Return Messages
    End Function
#End Region

#Region "Start Efficiency"
    <WebMethod(Description:="Start Efficiency Save")> _
    Public Function StartEffSave(ByVal XmlDoc As XmlDocument) As String
        Dim Sqlcmd As New SqlCommand, Param As SqlParameter
        Dim Messages As String, DS As New DataSet

        DS = RetDataSet(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With Sqlcmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "vStartEff"
                .Transaction = sqlTran
            End With

            With DS.Tables(0).Rows(0)
                Param = Sqlcmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                ' StartEffid and Garmentid go through Val, so both are bound as numbers rather
                ' than text.
                Param = Sqlcmd.Parameters.Add("@StartEffid", Val(.Item("StartEffid")))
                ' Group, SubGroup and Style are trimmed text, following the same split as the
                ' other save methods: ids and amounts through Val, labels through Trim.
                Param = Sqlcmd.Parameters.Add("@Group", Trim(.Item("Group")))
                Param = Sqlcmd.Parameters.Add("@SubGroup", Trim(.Item("SubGroup")))
                Param = Sqlcmd.Parameters.Add("@Garmentid", Val(.Item("Garmentid")))
                Param = Sqlcmd.Parameters.Add("@Style", Trim(.Item("Style")))
                ' The five day values are numeric through Val, which reads the leading number of
                ' each entry: "12.5" becomes 12.5, and an empty string becomes 0. A blank day is
                ' therefore saved as zero rather than rejected.
                Param = Sqlcmd.Parameters.Add("@FirstDay", Val(.Item("FirstDay")))
                Param = Sqlcmd.Parameters.Add("@SecondDay", Val(.Item("SecondDay")))
                Param = Sqlcmd.Parameters.Add("@ThirdDay", Val(.Item("ThirdDay")))
                Param = Sqlcmd.Parameters.Add("@ForthDay", Val(.Item("ForthDay")))
                Param = Sqlcmd.Parameters.Add("@FifthDay", Val(.Item("FifthDay")))
                Sqlcmd.ExecuteNonQuery()
            End With

            ' The commit happens only after ExecuteNonQuery succeeds; a SqlException from the
            ' procedure instead rolls back and returns its message.
            sqlTran.Commit()

        Catch Ex As SqlException

            sqlTran.Rollback()
            Messages = Ex.Message
        Finally
            DisposeConnect()
            Sqlcmd = Nothing
        End Try
        Return Messages
    End Function
#End Region


End Class
