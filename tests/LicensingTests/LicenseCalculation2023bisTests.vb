Imports System.Text.RegularExpressions

''' <summary>editor/licensing/licenseCalculation2023bis.aspx: customer, scheme, month grid.</summary>
Public Class LicenseCalculation2023bisTests
    Private Const PagePath As String = "/editor/licensing/licenseCalculation2023bis.aspx"

    Private Shared Function Options(page As String, combo As String) As List(Of String)
        ' Singleline lets the lazy match span a select written over several lines. Each option
        ' becomes "value|text"; an empty value and text give "|".
        Dim sel = Regex.Match(page, $"<select[^>]*name=""{combo}"".*?</select>", RegexOptions.Singleline).Value
        Return Regex.Matches(sel, "<option value=""([^""]*)""[^>]*>([^<]*)<").Cast(Of Match).Select(Function(m) m.Groups(1).Value & "|" & m.Groups(2).Value).ToList
    End Function

    ''' <summary>Chooses the customer (a postback), then the scheme and "get".</summary>
    Private Shared Function ShowGrid(site As Site, customer As String, def As String) As String
        ' The first postback names cmb_customers as __EVENTTARGET, as its auto-postback does, so
        ' the scheme options get filled. Only then can the scheme be posted, because a value that
        ' matches no item leaves the combo unselected.
        Dim page = site.PostBack(PagePath, site.GetText(PagePath), "__EVENTTARGET", "cmb_customers", "cmb_customers", customer, "cmb_schemes", "")
        Return site.PostBack(PagePath, page, "cmb_customers", customer, "cmb_schemes", def, "btn_get", "get")
    End Function

    <Fact>
    Public Sub CalranexSchemeShowsItsPolledMonthsOneRowPerYear()
        Dim desc = "Bis customer " & NewGUID()
        ' Basic polls fall in Nov 2023 (twice), Dec 2023 and Feb 2024. So the grid expects a 2023
        ' row with two cells and a 2024 row with one. The Oct 2023 trial poll has another level
        ' and must not show.
        Dim d = AddDefinition(False, "Calranex_Webex_Basic", desc)
        Dim trial = NewGUID()
        Db.Query("INSERT INTO license_calculation_external_scheme_definitions VALUES (@0, @1, 'x', @2, 'Trial', 0, 'Calranex_Webex_Trial')", trial, d.Customer, d.Scheme)
        For Each m In {#2024-02-03#, #2023-11-05#, #2023-12-01#, #2023-11-20#}
            AddPoll(d.Scheme, "LIC-" & m.Day, False, "Calranex_Webex_Basic", m)
        Next
        AddPoll(d.Scheme, "LIC-T", False, "Calranex_Webex_Trial", #2023-10-10#)
        Dim stored = NewGUID()
        Db.Query("INSERT INTO license_calculation_calranex_pdf VALUES (@0, @1, 'Calranex_Webex_Basic', '2023-12-01', 'x')", stored, d.Scheme)
        Dim site As New Site
        site.SignIn()

        Dim page = site.GetText(PagePath)
        Dim customers = Options(page, "cmb_customers")
        Assert.Equal("|", customers(0))
        Assert.Single(customers, $"{d.Customer}|{desc}")
        page = site.PostBack(PagePath, page, "__EVENTTARGET", "cmb_customers", "cmb_customers", d.Customer, "cmb_schemes", "")
        ' Each customer's scheme list begins with a blank option, followed by each definition's
        ' GUID and scheme description.
        Assert.Equal({"|", $"{d.Def}|Scheme {d.Scheme.Substring(0, 6)}", $"{trial}|Trial"}, Options(page, "cmb_schemes"))

        page = site.PostBack(PagePath, page, "cmb_customers", d.Customer, "cmb_schemes", d.Def, "btn_get", "get")
        Dim grid = Site.Grid(page)
        Assert.Equal({2, 1}, grid.Select(Function(r) r.Count))
        Assert.Contains("11/2023", grid(0)(0))
        ' A month without a stored PDF carries its definition, year and month as attributes.
        ' December instead links to the stored PDF.
        Assert.Contains($"ext_sch_def_guid=""{d.Def}"" data-year=""2023"" data-month=""11""", grid(0)(0))
        Assert.Contains($"licCalc2023_dlPDF.ashx?guid={stored}&amp;ext_sch_def_guid={d.Def}&amp;y=2023&amp;m=12", grid(0)(1))
        Assert.Contains("02/2024", grid(1)(0))
    End Sub

    <Fact>
    Public Sub GeneralSchemeRunsFromFirstHistoryMonthToNowPaddedToTwelve()
        Dim d = AddDefinition(False, "")
        ' The history starts on the 10th, 14 months back. For example, on 20 June 2025 it starts
        ' 10 April 2024, giving rows 2024 and 2025 and the months April 2024 to June 2025 = 15.
        Dim start = FirstOfMonth(-14).AddDays(9)
        Db.Query("INSERT INTO ninja_keys_request_license_history (CustomerGUID, SchemeGUID, RequestType, LicenseKey, CreatedDate) VALUES (@0, @1, 0, 'K', @2), (@0, @1, 0, 'K2', @3)", d.Customer, d.Scheme, start, start.AddMonths(3))
        Dim stored = NewGUID()
        Db.Query("INSERT INTO ninja_keys_request_license_calculation_hardcopy VALUES (@0, @1, @2, @3, 'x')", stored, d.Customer, d.Scheme, FirstOfMonth(-2))
        Dim site As New Site
        site.SignIn()

        Dim grid = Site.Grid(ShowGrid(site, d.Customer, d.Def))
        Assert.Equal(Today.Year - start.Year + 1, grid.Count)
        ' Each year row is padded to 12 cells. So the first month sits at column start.Month - 1,
        ' and only the cells marked div_month are months.
        Assert.All(grid, Sub(r) Assert.Equal(12, r.Count))
        Dim months = grid.SelectMany(Function(r) r).Where(Function(c) c.Contains("div_month")).ToList
        Assert.Equal(15, months.Count)
        Assert.Equal(months(0), grid(0)(start.Month - 1))
        Assert.Contains($"{start:MM/yyyy}", months(0))
        Assert.Contains($"{Today:MM/yyyy}", months.Last)
        ' Index 12 of 15 months is two months before the current one, which is where
        ' FirstOfMonth(-2) stored a hardcopy. Every other month is marked to load.
        Assert.Contains($"?guid={stored}&amp;ext_sch_def_guid={d.Def}", months(12))
        Assert.Equal(14, months.Where(Function(c) c.Contains("css_have_to_load")).Count)
    End Sub

    <Fact>
    Public Sub NoHistoryGivesMessageBlankSchemeNothingAndGetReplacesTheGrid()
        Dim d = AddDefinition(False, "")
        Dim site As New Site
        site.SignIn()

        Dim page = ShowGrid(site, d.Customer, d.Def)
        ' A scheme with no history shows this message instead of months.
        Assert.Contains("no data available. request history is empty for the scheme!", page)
        page = site.PostBack(PagePath, page, "cmb_customers", d.Customer, "cmb_schemes", d.Def, "btn_get", "get")
        ' Pressing get again still gives a single row, so the grid is replaced, not appended to. A
        ' blank scheme gives no grid rows at all.
        Assert.Single(Site.Grid(page))
        page = site.PostBack(PagePath, page, "cmb_customers", d.Customer, "cmb_schemes", "", "btn_get", "get")
        Assert.Empty(Site.Grid(page))
    End Sub
End Class
