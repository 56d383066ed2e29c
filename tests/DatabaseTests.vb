' Jobs that show what reached the database through the SQL Server stand-in.
<Collection("site")>
Public Class DatabaseTests
    <Fact>
    Public Sub kTrimRecSave_numbers_each_new_receipt()
        ' Wrapped in a function so the same header, with RecNo 0 and OpType New, can be posted
        ' twice; .Value is the returned receipt number as text.
        Dim save = Function() Site.Call("WovenService", "kTrimRecSave", Site.Doc("xmlDoc",
            Site.Row("tblTrimRecHdr", "RecSNo", 1, "finyear", 2026, "RecNo", 0, "PONO", 7, "RecDt", "2026-12-01", "DcDt", "2026-12-01",
                     "Remarks", "r", "DCNO", "DC9", "Rectype", "R", "OpType", "New")), Site.Arg("Type", 0)).Value
        Dim first = CLng(save())
        ' Each save takes the next number: if the first call returns 41, the second must return
        ' 42.
        Assert.Equal(first + 1, CLng(save()))
        Assert.Equal("DC9", Site.LastCall("kTrimRecHdrSave")("@DcNo"))
    End Sub

    <Fact>
    Public Sub ExecuteQuery_runs_sql_text_in_the_database()
        ' Three statements in one text; Single() below requires exactly one Id and one Name
        ' element in the reply.
        Dim result = Site.Call("WovenService", "ExecuteQuery", Site.Arg("StrQry",
            "CREATE TABLE Probe (Id INT, Name VARCHAR(20)); INSERT INTO Probe VALUES (7, 'seven'); SELECT Id, Name FROM Probe"))
        Assert.Equal("7", result.Descendants("Id").Single().Value)
        Assert.Equal("seven", result.Descendants("Name").Single().Value)
    End Sub

    <Fact>
    Public Sub ExecuteQuery_M_returns_a_rejected_query_as_its_error_table()
        Dim result = Site.Call("WovenService", "ExecuteQuery_M", Site.Arg("StrQry", "SELECT * FROM NoSuchTable"))
        ' The failure comes back as data rather than a fault, and its Message element names the
        ' table.
        Assert.Contains("NoSuchTable", result.Descendants("Message").Single().Value)
    End Sub
End Class
