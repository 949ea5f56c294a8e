Imports System.Text.RegularExpressions

''' <summary>editor/licensing/licenseCalculation2023.aspx: the Calranex lite, basic and trial buttons.</summary>
Public Class LicenseCalculation2023Tests
    Private Const PagePath As String = "/editor/licensing/licenseCalculation2023.aspx"
    ''' <summary>
    ''' These scheme GUIDs, and the definition GUIDs ending 01 to 03 below, are not inserted by
    ''' these tests, so the site must already know them.
    ''' </summary>
    Private Const LiteScheme As String = "e9a06be042034f458c57b45e3be4ec9d"
    Private Const BasicAndTrialScheme As String = "52d6b4a076e845b8b87154542a5de815"

    ''' <summary>The month cells after pressing the button.</summary>
    Private Shared Function Press(site As Site, button As String) As List(Of String)
        ' Loads the page, posts it back with the button's name as a field (WebForms uses the name
        ' to pick the clicked button), then flattens the grid into one list of cells.
        Return Site.Grid(site.PostBack(PagePath, site.GetText(PagePath), button, "x")).SelectMany(Function(r) r).ToList
    End Function

    <Fact>
    Public Sub LiteButtonShowsCompletedMonthsAndAGeneratedMonthDownloadsOnBothPages()
        Const liteDef As String = "3b8e1f0a6c2d4e5f9a7b1c3d5e7f9a01"
        AddPoll(LiteScheme, "a-b-c-d-e-f", True, "", #2021-08-09#)
        AddPoll(LiteScheme, "a-b-c-d-e-f", True, "", Today)
        Dim site As New Site
        site.SignIn()

        Dim cells = Press(site, "btn_get_calranex_lite")
        Dim august = cells.Single(Function(c) c.Contains("08/2021"))
        Assert.Contains($"data-ext-sch-def-guid=""{liteDef}""", august)
        ' A month with data but no PDF yet shows the sync icon. The current month must not appear,
        ' even though it has a poll.
        Assert.Contains("sync_.png", august)
        Assert.DoesNotContain(cells, Function(c) c.Contains($"{Today:MM/yyyy}"))

        Dim pdfGUID = Regex.Match(site.GeneratePdf(liteDef, #2021-08-01#), """pdf_guid"":""(\w+)""").Groups(1).Value
        Dim link = $"licCalc2023_dlPDF.ashx?guid={pdfGUID}&amp;ext_sch_def_guid={liteDef}&amp;y=2021&amp;m=8"
        Assert.Contains(link, Press(site, "btn_get_calranex_lite").Single(Function(c) c.Contains("08/2021")))
        ' Links in the page are HTML-encoded (&amp;), so the link is decoded before it is
        ' requested.
        Assert.StartsWith("%PDF", site.GetText("/handlers/licensing/" & Net.WebUtility.HtmlDecode(link)))
        Dim bis = "/editor/licensing/licenseCalculation2023bis.aspx"
        Dim page = site.PostBack(bis, site.GetText(bis), "__EVENTTARGET", "cmb_customers", "cmb_customers", "c0ffee00c0ffee00c0ffee00c0ffee01", "cmb_schemes", "")
        ' On the bis page, the scheme combo's value is the definition GUID. The same customer and
        ' definition must show the same stored PDF link.
        Assert.Contains(link, site.PostBack(bis, page, "cmb_customers", "c0ffee00c0ffee00c0ffee00c0ffee01", "cmb_schemes", liteDef, "btn_get", "get"))
    End Sub

    <Fact>
    Public Sub ButtonsShowNoMonthsWhenTheSchemeFileCannotBeRead()
        Dim file = IO.Path.Combine(Configuration.ConfigurationManager.AppSettings("SiteRoot"), "App_Data", "extern_scheme_definitions.xml")
        ' With the scheme definition file moved away, the buttons must still render the results
        ' table, only with no cells. Finally puts the file back for later tests.
        IO.File.Move(file, file & ".away")
        Try
            Dim site As New Site
            site.SignIn()
            Dim page = site.PostBack(PagePath, site.GetText(PagePath), "btn_get_calranex_lite", "x")
            Assert.Contains("id=""tbl_pdfResults""", page)
            Assert.Empty(Site.Grid(page))
        Finally
            IO.File.Move(file & ".away", file)
        End Try
    End Sub

    <Fact>
    Public Sub BasicAndTrialButtonsShowTheMonthsOfTheirOwnLevel()
        ' Both polls use the same scheme. Only LicenseLevelOfProduct separates them, so each
        ' button must show only its own level's month.
        AddPoll(BasicAndTrialScheme, "x", False, "Calranex_Webex_Basic", #2020-01-05#)
        AddPoll(BasicAndTrialScheme, "x", False, "Calranex_Webex_Trial", #2020-02-05#)
        Dim site As New Site
        site.SignIn()

        Dim basic = Press(site, "btn_get_calranex_basic")
        Dim trial = Press(site, "btn_get_calranex_trial")

        Assert.Contains("data-ext-sch-def-guid=""3b8e1f0a6c2d4e5f9a7b1c3d5e7f9a02""", basic.Single(Function(c) c.Contains("01/2020")))
        Assert.DoesNotContain(basic, Function(c) c.Contains("02/2020"))
        Assert.Contains("data-ext-sch-def-guid=""3b8e1f0a6c2d4e5f9a7b1c3d5e7f9a03""", trial.Single(Function(c) c.Contains("02/2020")))
        Assert.DoesNotContain(trial, Function(c) c.Contains("01/2020"))
    End Sub
End Class
