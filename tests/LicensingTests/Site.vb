Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports MySqlConnector

''' <summary>A browser session on the test site: cookies, sign-in, GETs and WebForms postbacks.</summary>
Public Class Site
    Public Shared ReadOnly Url As String = Configuration.ConfigurationManager.AppSettings("SiteUrl")
    ''' <summary>
    ''' The client keeps the session cookie across all of this object's requests. It does not follow
    ''' redirects, so tests can read a Location header.
    ''' </summary>
    Private ReadOnly client As HttpClient

    ''' <summary>licensed: requests carry the header the test-only licence module grants.</summary>
    Public Sub New(Optional licensed As Boolean = True)
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = New Net.CookieContainer, .AllowAutoRedirect = False}) With {.BaseAddress = New Uri(Url)}
        ' Without this header, TestLicenseModule leaves the licence check's own answer in place,
        ' which refuses the site.
        If licensed Then client.DefaultRequestHeaders.Add("X-Test-Licence", "granted")
    End Sub

    Public Sub SignIn(Optional type As String = "SuperAdmin", Optional rights As String = "licensing_boxes_view,licensing_diagramUsers_show")
        ' Sign-in answers with a redirect that is not followed. What matters is the session cookie
        ' it leaves in the container.
        GetResponse($"/signin.ashx?guid=agent1&type={type}&rights={rights}&ReturnUrl=/")
    End Sub

    Public Function GetResponse(path As String) As HttpResponseMessage
        Return client.GetAsync(path).Result
    End Function

    Public Function GetText(path As String) As String
        Return GetResponse(path).Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Posts the page's form back with its hidden fields and the given fields.</summary>
    Public Function PostBack(path As String, page As String, ParamArray fields As String()) As String
        ' Only hidden inputs written with attributes in the order type, name, id, value are
        ' gathered. This keeps view state and event validation, but it means combo values must be
        ' passed in every call.
        Dim form = Regex.Matches(page, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""").Cast(Of Match).ToDictionary(Function(m) m.Groups(1).Value, Function(m) Net.WebUtility.HtmlDecode(m.Groups(2).Value))
        ' Fields come in name/value pairs and overwrite hidden values of the same name. An odd
        ' count runs past the array's end.
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return client.PostAsync(path, New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>GETs genPDF for a definition's month and returns its JSON answer.</summary>
    Public Function GeneratePdf(defGUID As String, month As Date) As String
        ' Year and month go out as JSON strings, while HandlerTests sends them as numbers.
        Return GetText("/handlers/licensing/licCalc2023_genPDF.ashx?form_data=" & Uri.EscapeDataString($"{{""ext_sch_def_guid"":""{defGUID}"",""year"":""{month.Year}"",""month"":""{month.Month}""}}"))
    End Function

    Public Function Download(pdfGUID As String, defGUID As String, month As Date) As HttpResponseMessage
        Return GetResponse($"/handlers/licensing/licCalc2023_dlPDF.ashx?guid={pdfGUID}&ext_sch_def_guid={defGUID}&y={month.Year}&m={month.Month}")
    End Function

    ''' <summary>The cells of the page's result grid, row by row.</summary>
    Public Shared Function Grid(page As String) As List(Of List(Of String))
        ' Reads the table with id tbl_pdfResults. When there is none, the match is empty and so is
        ' the list. Each tr gives a list of its td elements, markup included.
        Dim table = Regex.Match(page, "<table[^>]*id=""tbl_pdfResults"".*?</table>", RegexOptions.Singleline).Value
        Return Regex.Matches(table, "<tr.*?</tr>", RegexOptions.Singleline).Cast(Of Match).Select(
            Function(r) Regex.Matches(r.Value, "<td.*?</td>", RegexOptions.Singleline).Cast(Of Match).Select(Function(c) c.Value).ToList).ToList
    End Function

    Public Shared Function PdfText(pdf As Byte()) As String
        Dim file = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(file, pdf)
        ' pdftotext -layout keeps columns on one line, which the tests' row patterns using \s+
        ' depend on. The text is read from standard output.
        Dim proc = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("pdftotext", $"-layout {file} -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Return proc.StandardOutput.ReadToEnd()
    End Function
End Class

''' <summary>The test database.</summary>
Public Module Db
    Public Function Query(sql As String, ParamArray values As Object()) As Data.DataTable
        ' Each call opens its own connection and binds values in order as @0, @1 and so on.
        ' Inserts go through Fill too and return an empty table.
        Using cn As New MySqlConnection(Configuration.ConfigurationManager.ConnectionStrings("Autoprov").ConnectionString), da As New MySqlDataAdapter(sql, cn)
            For i As Integer = 0 To values.Length - 1
                da.SelectCommand.Parameters.AddWithValue("@" & i, values(i))
            Next
            Dim dt As New Data.DataTable
            da.Fill(dt)
            Return dt
        End Using
    End Function

    Public Function NewGUID() As String
        Return Guid.NewGuid.ToString("N")
    End Function

    Public Function FirstOfMonth(monthsFromNow As Integer) As Date
        ' Counts from the first of the current month, so on 20 June 2025, -14 gives 1 April 2024.
        Return New Date(Today.Year, Today.Month, 1).AddMonths(monthsFromNow)
    End Function

    ''' <summary>A new customer with one scheme definition; returns (definition, customer, scheme).</summary>
    Public Function AddDefinition(isLite As Boolean, level As String, Optional customerDesc As String = "Test customer") As (Def As String, Customer As String, Scheme As String)
        Dim d = (Def:=NewGUID(), Customer:=NewGUID(), Scheme:=NewGUID())
        ' Values follow the table's column order: definition, customer, customer description,
        ' scheme, scheme description, lite flag, level. The scheme description shows up in PDF
        ' file names and combo text.
        Query("INSERT INTO license_calculation_external_scheme_definitions VALUES (@0, @1, @2, @3, @4, @5, @6)", d.Def, d.Customer, customerDesc, d.Scheme, "Scheme " & d.Scheme.Substring(0, 6), isLite, level)
        Return d
    End Function

    Public Sub AddPoll(scheme As String, licid As String, isLite As Boolean, level As String, created As Date)
        ' Year and month are stored beside the date, as separate columns.
        Query("INSERT INTO ninja_poll_incoming_month_distinct (SchemeGUID, LICID, IsLite, LicenseLevelOfProduct, CreatedDate, CreatedDateYear, CreatedDateMonth) VALUES (@0, @1, @2, @3, @4, @5, @6)",
              scheme, licid, isLite, level, created, created.Year, created.Month)
    End Sub
End Module
