Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Math
Imports Microsoft.VisualBasic

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    '###########################################
    '	Start  Pattern Save
    '###########################################
    <WebMethod(Description:="Pattern Save")> _
    Public Function PatternSave(ByVal xmlDoc As XmlDocument, ByVal strFilePathName As String) As String
        ' Writes a pattern header through kPatternSave, then rows through kPatFabRef and kMark,
        ' all inside one transaction on SqlCon. It returns the pattern number as text. On a
        ' SqlException everything is rolled back and the bare message is returned, without the "~"
        ' marker that kOthPurSave adds.
        Dim SqlCmd As SqlCommand
        Dim SqlPara As New SqlParameter
        ' Holds the number that every detail row is saved under. It stays 0 when the DataSet has
        ' no tables.
        Dim rsPattemNo As Long
        ' This is a local DS, so the class-level DS field filled by the retrieve methods is left
        ' untouched.
        Dim DS As DataSet
        Dim SqlPara1 As New SqlParameter

        DS = New DataSet
        DS = RetDataSet(xmlDoc)
        Try
            MakeConnect()
            ' sqlTran is a class field that GDCINUpdDtl and others also read. While this local
            ' transaction is open, SqlClient rejects commands on the connection that lack their
            ' Transaction, so each command setup below attaches it.
            sqlTran = SqlCon.BeginTransaction()


            ' With no tables, the header is skipped and rsPattemNo stays 0. Both detail lookups
            ' then find nothing, the empty transaction commits, and "0" is returned.
            If DS.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand()
                SqlPara = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "kPatternSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' Only row 0 of tblPatternHdr is used.
                With DS.Tables("tblPatternHdr").Rows(0)
                    ' Dates and times are sent as trimmed strings, leaving any conversion to the
                    ' server.
                    SqlPara = SqlCmd.Parameters.Add("@PatternDate", Trim(.Item("PatternDate")))
                    ' DataRow column lookup falls back to a case-insensitive match, so "buyerID"
                    ' finds a column named BuyerID.
                    SqlPara = SqlCmd.Parameters.Add("@BuyerID", Val(.Item("buyerID")))
                    SqlPara = SqlCmd.Parameters.Add("@GarmentID", Val(.Item("GarmentId")))
                    SqlPara = SqlCmd.Parameters.Add("@CountryID", Val(.Item("CountryID")))


                    SqlPara = SqlCmd.Parameters.Add("@JnewPat", Trim(.Item("JNewPat")))
                    SqlPara = SqlCmd.Parameters.Add("@JAmendPat", Trim(.Item("JAmendPat")))
                    SqlPara = SqlCmd.Parameters.Add("@JShrink", Trim(.Item("JShrink")))
                    SqlPara = SqlCmd.Parameters.Add("@JGrading", Trim(.Item("JGrading")))
                    SqlPara = SqlCmd.Parameters.Add("@JDuplication", Trim(.Item("JDuplication")))
                    SqlPara = SqlCmd.Parameters.Add("@JTrimming", Trim(.Item("JTrimming")))
                    SqlPara = SqlCmd.Parameters.Add("@JTracing", Trim(.Item("JTracing")))
                    SqlPara = SqlCmd.Parameters.Add("@JDiscradvice", Trim(.Item("JDiscradvice")))
                    SqlPara = SqlCmd.Parameters.Add("@SPattern", Trim(.Item("SPattern")))
                    SqlPara = SqlCmd.Parameters.Add("@SRPattern", Trim(.Item("SRPattern")))
                    SqlPara = SqlCmd.Parameters.Add("@SSpecUse", Trim(.Item("SSpecUse")))
                    SqlPara = SqlCmd.Parameters.Add("@SFabricRef", Trim(.Item("SFabricRef")))
                    SqlPara = SqlCmd.Parameters.Add("@SPurpose", Trim(.Item("SPurpose")))
                    SqlPara = SqlCmd.Parameters.Add("@SStatus", Trim(.Item("SStatus")))
                    SqlPara = SqlCmd.Parameters.Add("@SOriginalApprov", Trim(.Item("SOriginalApprov")))
                    SqlPara = SqlCmd.Parameters.Add("@SGarmentWash", Trim(.Item("SGarmentWash")))
                    SqlPara = SqlCmd.Parameters.Add("@SSketchAvl", Trim(.Item("SSketchAvl")))
                    SqlPara = SqlCmd.Parameters.Add("@SBGSpecial", Trim(.Item("SBGSpecial")))
                    SqlPara = SqlCmd.Parameters.Add("@SBGNormal", Trim(.Item("SBGNormal")))
                    SqlPara = SqlCmd.Parameters.Add("@SSHWarp", Trim(.Item("SSHWarp")))
                    SqlPara = SqlCmd.Parameters.Add("@SSHWeft", Trim(.Item("SSHWeft")))
                    SqlPara = SqlCmd.Parameters.Add("@SSHMulti", Trim(.Item("SSHMulti")))
                    SqlPara = SqlCmd.Parameters.Add("@SSHNil", Trim(.Item("SSHNil")))
                    SqlPara = SqlCmd.Parameters.Add("@SSHWarPP", Trim(.Item("SSHWarPP")))
                    SqlPara = SqlCmd.Parameters.Add("@SSHWEFTP", Trim(.Item("SSHWEFTP")))
                    SqlPara = SqlCmd.Parameters.Add("@SSHMULTIP", Trim(.Item("SSHMULTIP")))


                    SqlPara = SqlCmd.Parameters.Add("@IInterType", Trim(.Item("IIntertype")))
                    SqlPara = SqlCmd.Parameters.Add("@IInterPlace", Trim(.Item("IInterPlace")))
                    SqlPara = SqlCmd.Parameters.Add("@IInterGrain", Trim(.Item("IinterGrain")))
                    SqlPara = SqlCmd.Parameters.Add("@ISpecialInst", Trim(.Item("ISpecialInst")))
                    SqlPara = SqlCmd.Parameters.Add("@IAmendment", Trim(.Item("IAmendMent")))
                    SqlPara = SqlCmd.Parameters.Add("@IDeliveryOn", Trim(.Item("IDeliveryOn")))

                    SqlPara = SqlCmd.Parameters.Add("@OOtherInst", Trim(.Item("OOtherInst")))
                    SqlPara = SqlCmd.Parameters.Add("@MFinished", Trim(.Item("MFinished")))
                    ' Numeric identifiers go through Val, so an empty or non-numeric value is sent
                    ' as 0 rather than raising an error.
                    SqlPara = SqlCmd.Parameters.Add("@JobNo", Val(.Item("JobNo")))
                    SqlPara = SqlCmd.Parameters.Add("@JobDate", Trim(.Item("jobDate")))
                    SqlPara = SqlCmd.Parameters.Add("@JTobeCompDate", Trim(.Item("JTobeCompDate")))
                    SqlPara = SqlCmd.Parameters.Add("@JTobeCompTime", Trim(.Item("JTobeCompTime")))
                    SqlPara = SqlCmd.Parameters.Add("@JRevived", Trim(.Item("JRevived")))
                    SqlPara = SqlCmd.Parameters.Add("@JStorage", Trim(.Item("JStorage")))
                    SqlPara = SqlCmd.Parameters.Add("@JCompDate", Trim(.Item("JCompDate")))
                    SqlPara = SqlCmd.Parameters.Add("@JRemarks", Trim(.Item("JRemarks")))
                    SqlPara = SqlCmd.Parameters.Add("@UserId", Trim(.Item("UserID")))
                    SqlPara = SqlCmd.Parameters.Add("@Notes", Trim(.Item("Notes")))

                    SqlPara = SqlCmd.Parameters.Add("@Style", Trim(.Item("Style")))
                    SqlPara = SqlCmd.Parameters.Add("@SSizeSet", Trim(.Item("SSizeSet")))
                    SqlPara = SqlCmd.Parameters.Add("@EnqNo", Val(.Item("EnqNo")))
                    SqlPara = SqlCmd.Parameters.Add("@OrderId", Val(.Item("OrderID")))
                    SqlPara = SqlCmd.Parameters.Add("@Type", Trim(.Item("Type")))
                    ' CompID, OrderNO and IpoNo are sent as trimmed text, unlike the identifiers
                    ' above that pass through Val.
                    SqlPara = SqlCmd.Parameters.Add("@CompID", Trim(.Item("CompID")))
                    SqlPara = SqlCmd.Parameters.Add("@OrderNo", Trim(.Item("OrderNO")))
                    SqlPara = SqlCmd.Parameters.Add("@IpoNo", Trim(.Item("IpoNo")))
                    SqlPara = SqlCmd.Parameters.Add("@OrderDt", Trim(.Item("OrderDt")))
                    SqlPara = SqlCmd.Parameters.Add("@GarmentType", Trim(.Item("GarmentType")))
                    SqlPara = SqlCmd.Parameters.Add("@strUser", Trim(.Item("StrUSer")))
                    SqlPara = SqlCmd.Parameters.Add("@ReqTime", Trim(.Item("ReqTime")))
                    SqlPara = SqlCmd.Parameters.Add("@Label", Trim(.Item("Label")))

                    SqlPara = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))


                    ' @PatternNo must stay the last parameter assigned to SqlPara. The direction,
                    ' the type and the read-back after ExecuteNonQuery all act on whatever SqlPara
                    ' points to, so adding a parameter after this line would redirect them.
                    SqlPara = SqlCmd.Parameters.Add("@PatternNo", Val(.Item("PatternNo")))
                    SqlPara.Direction = ParameterDirection.InputOutput
                    ' Int replaces the Float type that Add infers from the Double returned by Val.
                    SqlPara.SqlDbType = SqlDbType.Int
                    SqlCmd.ExecuteNonQuery()

                    ' For "New", the number comes back through @PatternNo. Otherwise the incoming
                    ' PatternNo is kept, so editing pattern 57 saves every detail row under 57.
                    If Trim(.Item("OpType")) = "New" Then
                        rsPattemNo = SqlPara.Value
                    Else
                        rsPattemNo = Val(.Item("PatternNo"))
                    End If
                End With


            End If

            '//////////////////////////Save Section1 DetailS 
            Try
                ' The table is tested as "tblFabRef" but read as "tblfabRef". DataTableCollection
                ' falls back to a case-insensitive match, so both names reach the same table
                ' unless another table differs from it only by case.
                If DS.Tables("tblFabRef").Rows.Count <> 0 Then
                    Dim fbref As DataTable = DS.Tables("tblfabRef")
                    Dim fbref_I As Integer
                    For fbref_I = 0 To fbref.Rows.Count - 1
                        SqlCmd = New SqlCommand()
                        SqlPara = New SqlParameter
                        With SqlCmd
                            .Connection = SqlCon
                            .CommandText = "kPatFabRef"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With
                        ' Every row is keyed to rsPattemNo, which for a new pattern exists only
                        ' after the header call above.
                        SqlPara = SqlCmd.Parameters.Add("@PAtNo", Val(rsPattemNo))
                        SqlPara = SqlCmd.Parameters.Add("@PATSLNO", Val(fbref.Rows(fbref_I).Item("PatSLNO")))
                        SqlPara = SqlCmd.Parameters.Add("@Content", Trim(fbref.Rows(fbref_I).Item("Content")))
                        SqlPara = SqlCmd.Parameters.Add("@Weaven", Trim(fbref.Rows(fbref_I).Item("Weaven")))
                        SqlPara = SqlCmd.Parameters.Add("@Position", Trim(fbref.Rows(fbref_I).Item("Position")))
                        SqlPara = SqlCmd.Parameters.Add("@CutWidth", Trim(fbref.Rows(fbref_I).Item("cutWidth")))
                        SqlPara = SqlCmd.Parameters.Add("@Cons", Val((fbref.Rows(fbref_I).Item("Cons"))))
                        SqlPara = SqlCmd.Parameters.Add("@Warp", Trim(fbref.Rows(fbref_I).Item("Warp")))
                        SqlPara = SqlCmd.Parameters.Add("@Weft", Trim(fbref.Rows(fbref_I).Item("Weft")))
                        SqlPara = SqlCmd.Parameters.Add("@Multi", Trim(fbref.Rows(fbref_I).Item("Multi")))
                        SqlPara = SqlCmd.Parameters.Add("@Nil", Trim(fbref.Rows(fbref_I).Item("Nil")))
                        SqlPara = SqlCmd.Parameters.Add("@Reference", Trim(fbref.Rows(fbref_I).Item("Reference")))
                        SqlPara = SqlCmd.Parameters.Add("@Remarks", Trim(fbref.Rows(fbref_I).Item("Remarks")))
                        SqlPara = SqlCmd.Parameters.Add("@OpType", Trim(fbref.Rows(fbref_I).Item("OpType")))
                        SqlCmd.ExecuteNonQuery()
                    Next fbref_I
                End If
            Catch ex As System.NullReferenceException
            End Try
            '//////////////////////////Save Section2 DetailS 
            Try
                ' A missing tblMark, like a missing tblFabRef, yields Nothing, and the
                ' NullReferenceException is caught. The save still commits whichever sections were
                ' present.
                If DS.Tables("tblMark").Rows.Count <> 0 Then
                    Dim Sec1 As DataTable = DS.Tables("tblMark")
                    Dim Sec1_I As Integer
                    For Sec1_I = 0 To Sec1.Rows.Count - 1
                        SqlCmd = New SqlCommand()
                        SqlPara = New SqlParameter
                        With SqlCmd
                            .Connection = SqlCon
                            .CommandText = "kMark"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With
                        SqlPara = SqlCmd.Parameters.Add("@PAtNo", Val(rsPattemNo))
                        SqlPara = SqlCmd.Parameters.Add("@PATSLNO", Val(Sec1.Rows(Sec1_I).Item("PatSLNO")))
                        SqlPara = SqlCmd.Parameters.Add("@Content", Trim(Sec1.Rows(Sec1_I).Item("Content")))
                        SqlPara = SqlCmd.Parameters.Add("@Weaven", Trim(Sec1.Rows(Sec1_I).Item("Weaven")))
                        ' The wastage, shrink and consumption values pass through Val, so a blank
                        ' is sent as 0.
                        SqlPara = SqlCmd.Parameters.Add("@Wastage", Val((Sec1.Rows(Sec1_I).Item("Wastage"))))
                        SqlPara = SqlCmd.Parameters.Add("@FusShrink", Val((Sec1.Rows(Sec1_I).Item("FusShrink"))))
                        SqlPara = SqlCmd.Parameters.Add("@SewShrink", Val((Sec1.Rows(Sec1_I).Item("SewShrink"))))
                        SqlPara = SqlCmd.Parameters.Add("@ConsPerPc", Val((Sec1.Rows(Sec1_I).Item("ConsPerPc"))))
                        SqlPara = SqlCmd.Parameters.Add("@OpType", Trim(Sec1.Rows(Sec1_I).Item("OpType")))
                        SqlCmd.ExecuteNonQuery()
                    Next Sec1_I
                End If
            Catch ex As System.NullReferenceException

            End Try
            ' Commit is reached only if no SqlException escaped the blocks above. A
            ' NullReferenceException from a missing detail table does not prevent it.
            sqlTran.Commit()
            ' The Long is converted to the String result, for example 57 becomes "57".
            Return rsPattemNo
        Catch ex As SqlException
            ' Rolls back the header and any rows already written, so a failing row leaves no
            ' partial pattern.
            sqlTran.Rollback()
            Return ex.Message
        Finally
            ' This runs on success and failure alike. Clearing sqlTran stops a later method that
            ' attaches the field from picking up this finished transaction.
            DisposeConnect()
            SqlCmd = Nothing
            SqlPara = Nothing
            sqlTran = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fetches a pattern by number through kPatternRet and returns every result set as XML built by
    ''' GetXMLDoc. Unlike OthPurRet, it rethrows errors to the caller, and Finally closes the
    ''' connection either way.
    ''' </summary>
    <WebMethod(Description:="Company Details To Get")> _
    Public Function PatternRet(ByVal lngPatNo As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlPara As New SqlParameter
        ' Fills the class-level DS field, replacing its previous contents.
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand()
            SqlPara = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kPatternRet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPara = SqlCmd.Parameters.Add("@PatternNO", Val(lngPatNo))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim xml As New XmlDocument
            xml = GetXMLDoc(DS)
            ' Returning inside Try still runs Finally, so the connection closes after the XML is
            ' built.
            Return xml
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
    '###########################################
    'End Pattern Save
    '###########################################
End Class
