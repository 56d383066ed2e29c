''' <summary>Starts the site once through the repository's start script, as users do, and stops it after.</summary>
Public Class Site
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot()
    Public Shared ReadOnly Url As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("SITE_PORT"), "8091") & "/"

    Public Sub New()
        Dim output = RunStart("")
        If Not output.Contains(Url) Then Throw New InvalidOperationException("start failed: " & output)
    End Sub

    ''' <summary>Starts the site afresh: on Mono the host stops answering once a change to Web.config restarts the application.</summary>
    Public Shared Sub Restart()
        RunStart("")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RunStart("stop")
    End Sub

    Private Shared Function FindRoot() As String
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "start"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    Private Shared Function RunStart(args As String) As String
        Dim info As New ProcessStartInfo("bash", "start " & args) With {
            .WorkingDirectory = Root, .UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(info)
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>Calls a web method with SOAP 1.1; each argument is (name, inner XML) and the result element comes back.</summary>
    Public Shared Function [Call](service As String, method As String, ParamArray args As (Name As String, Xml As String)()) As XElement
        Dim ns = "http://tempuri.org/" & If(service = "Service1", "", "Callavel.Quasanix.Dotnet.WebService/" & service)
        Dim body As New StringBuilder()
        body.Append("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>")
        body.AppendFormat("<{0} xmlns=""{1}"">", method, ns)
        For Each a In args
            body.AppendFormat("<{0}>{1}</{0}>", a.Name, a.Xml)
        Next
        body.AppendFormat("</{0}></soap:Body></soap:Envelope>", method)
        Dim request = CType(WebRequest.Create(Url & service & ".asmx"), HttpWebRequest)
        request.Method = "POST"
        request.Timeout = 300000
        request.ContentType = "text/xml; charset=utf-8"
        request.Headers.Add("SOAPAction", """" & ns.TrimEnd("/"c) & "/" & method & """")
        Dim bytes = Encoding.UTF8.GetBytes(body.ToString())
        Using s = request.GetRequestStream()
            s.Write(bytes, 0, bytes.Length)
        End Using
        Dim reply As String
        Try
            Using response = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                reply = reader.ReadToEnd()
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Using reader As New StreamReader(ex.Response.GetResponseStream())
                Throw New InvalidOperationException(method & " faulted: " & reader.ReadToEnd())
            End Using
        End Try
        Dim result = XDocument.Parse(reply).Descendants(XName.Get(method & "Result", ns)).FirstOrDefault()
        Return If(result, New XElement(XName.Get(method & "Result", ns)))
    End Function

    ''' <summary>A setting of the site's Web.config.</summary>
    Public Shared Function Setting(key As String) As String
        Return XDocument.Load(Path.Combine(Root, "src", "Web.config")).Descendants("add").First(Function(e) e.@key = key).@value
    End Function

    ''' <summary>Runs SQL on the SQL Server stand-in, as the site's ConnectionString names it; the first result set comes back.</summary>
    Public Shared Function Query(sql As String, ParamArray values As Object()) As DataTable
        Using connection As New SqlConnection(Setting("ConnectionString")), command As New SqlCommand(sql, connection)
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim table As New DataTable()
            connection.Open()
            Using reader = command.ExecuteReader()
                table.Load(reader)
            End Using
            Return table
        End Using
    End Function

    ''' <summary>Every call of a procedure that the stand-in journalled, oldest first: each its parameters by name.</summary>
    Public Shared Function CallsOf(procName As String) As List(Of Dictionary(Of String, String))
        Dim rows = Query("SELECT CallNo, ParamName, ParamValue FROM ProcCall WHERE ProcName = @p0 ORDER BY CallNo, Ordinal", procName)
        Return rows.Rows.Cast(Of DataRow)().GroupBy(Function(r) CLng(r(0))).Select(
            Function(g) g.Where(Function(r) Not IsDBNull(r(1))).ToDictionary(Function(r) CStr(r(1)), Function(r) If(IsDBNull(r(2)), Nothing, CStr(r(2))))).ToList()
    End Function

    ''' <summary>The last calls of a procedure that the stand-in journalled, oldest first.</summary>
    Public Shared Function LastCalls(procName As String, count As Integer) As List(Of Dictionary(Of String, String))
        Dim calls = CallsOf(procName)
        Return calls.Skip(Math.Max(0, calls.Count - count)).ToList()
    End Function

    ''' <summary>The parameters of the last call of a procedure that the stand-in journalled, by name.</summary>
    Public Shared Function LastCall(procName As String) As Dictionary(Of String, String)
        Dim calls = CallsOf(procName)
        Return If(calls.Count = 0, New Dictionary(Of String, String), calls.Last())
    End Function

    ''' <summary>A posted XML document argument: its root element and one element per table row.</summary>
    Public Shared Function Doc(name As String, ParamArray rows As XElement()) As (String, String)
        Return (name, "<Root xmlns="""">" & String.Concat(rows.Select(Function(r) r.ToString(SaveOptions.DisableFormatting))) & "</Root>")
    End Function

    ''' <summary>One table row of a posted document: Row("tblX", "Col", value, "Col2", value2 ...).</summary>
    Public Shared Function Row(table As String, ParamArray pairs As Object()) As XElement
        Dim e As New XElement(table)
        For i = 0 To pairs.Length - 2 Step 2
            e.Add(New XElement(CStr(pairs(i)), Convert.ToString(pairs(i + 1), Globalization.CultureInfo.InvariantCulture)))
        Next
        Return e
    End Function

    ''' <summary>A DataSet argument, as a .NET client sends it: its schema, then its diffgram, whose rows are in no namespace.</summary>
    Public Shared Function DataSetArg(name As String, ds As DataSet) As (String, String)
        Dim diff As New StringWriter()
        ds.WriteXml(diff, XmlWriteMode.DiffGram)
        Dim data = XDocument.Parse(diff.ToString()).Root
        data.Elements().First().Add(New XAttribute("xmlns", ""))
        Return (name, XDocument.Parse(ds.GetXmlSchema()).Root.ToString() & data.ToString())
    End Function

    ''' <summary>The texts of the elements of a name in a result, wherever they stand.</summary>
    Public Shared Function Values(result As XElement, name As String) As List(Of String)
        Return result.Descendants().Where(Function(e) e.Name.LocalName = name).Select(Function(e) e.Value).ToList()
    End Function

    ''' <summary>A plain string argument, escaped.</summary>
    Public Shared Function Arg(name As String, value As Object) As (String, String)
        Return (name, System.Security.SecurityElement.Escape(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)))
    End Function
End Class

<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class
