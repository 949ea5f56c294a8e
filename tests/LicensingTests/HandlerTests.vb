Imports System.Text.RegularExpressions

''' <summary>licCalc2023_dlPDF and licenseCalcHardCopies, and the checks every page and handler keeps.</summary>
Public Class HandlerTests

    <Fact>
    Public Sub HardCopiesAnswerTheCustomersSchemeListAsJson()
        Dim d = AddDefinition(False, "")
        Dim first = NewGUID(), second = NewGUID()
        Db.Query("INSERT INTO ninja_keys_request_license_calculation_hardcopy VALUES (@0, @2, @3, '2024-01-01', 'abc'), (@1, @2, @3, '2024-02-01', 'abcdef'), (@4, @2, 'other', '2024-02-01', 'x')", first, second, d.Customer, d.Scheme, NewGUID())
        Dim site As New Site
        site.SignIn()

        Dim answer = site.GetText($"/handlers/licensing/licenseCalcHardCopies.ashx?cid={d.Customer}&sid={d.Scheme}")

        ' DataLength is the stored PDF's byte count ('abc' → 3, 'abcdef' → 6). Both sides are
        ' sorted, so the handler's row order does not matter. The regex takes each flat JSON
        ' object.
        Assert.Equal({$"{{""GUID"":""{first}"",""Year"":2024,""Month"":1,""DataLength"":3}}", $"{{""GUID"":""{second}"",""Year"":2024,""Month"":2,""DataLength"":6}}"}.OrderBy(Function(o) o),
                     Regex.Matches(answer, "\{[^}]*\}").Cast(Of Match).Select(Function(m) m.Value).OrderBy(Function(o) o))
    End Sub

    <Fact>
    Public Sub DownloadAnswersNothingForWrongOrMissingInput()
        Dim d = AddDefinition(False, "")
        Dim stored = NewGUID()
        Db.Query("INSERT INTO ninja_keys_request_license_calculation_hardcopy VALUES (@0, @1, @2, '2024-01-01', 'pdf')", stored, d.Customer, d.Scheme)
        Dim site As New Site
        site.SignIn()
        Dim dl = "/handlers/licensing/licCalc2023_dlPDF.ashx"

        Assert.Equal("pdf", site.GetText($"{dl}?guid={stored}&ext_sch_def_guid={d.Def}&y=2024&m=1"))
        For Each q In {$"guid={stored}&ext_sch_def_guid={NewGUID()}&y=2024&m=1", $"ext_sch_def_guid={d.Def}&y=2024&m=1",
                           $"guid={stored}&ext_sch_def_guid={d.Def}&y=2024", $"guid={stored}&ext_sch_def_guid={d.Def}&y=x&m=1",
                           $"guid={NewGUID()}&ext_sch_def_guid={d.Def}&y=2024&m=1"}
            Assert.Equal("", site.GetText($"{dl}?{q}"))
        Next
    End Sub

    <Fact>
    Public Sub PagesAndHandlersKeepTheirChecks()
        Dim pages = {"/editor/licensing/licenseCalculation2023bis.aspx", "/editor/licensing/licenseCalculation2023.aspx"}
        Dim d = AddDefinition(True, "")
        Dim stored = NewGUID()
        ' The definition is lite, so the download looks in license_calculation_calranex_pdf. The
        ' values follow its column order: GUID, scheme, level, month, PDF.
        Db.Query("INSERT INTO license_calculation_calranex_pdf VALUES (@0, @1, '', '2024-01-01', 'pdf')", stored, d.Scheme)
        Dim handlers = {$"/handlers/licensing/licCalc2023_dlPDF.ashx?guid={stored}&ext_sch_def_guid={d.Def}&y=2024&m=1",
                        $"/handlers/licensing/licenseCalcHardCopies.ashx?cid={d.Customer}&sid={d.Scheme}",
                        "/handlers/licensing/licCalc2023_genPDF.ashx?form_data=" & Uri.EscapeDataString($"{{""ext_sch_def_guid"":""{d.Def}"",""year"":2024,""month"":1}}")}

        Dim noSession As New Site
        For Each page In pages
            ' Redirects are not followed, so the Location header shows that a request with no
            ' session is sent to the error page.
            Assert.Equal("/editor/builder/error.aspx", noSession.GetResponse(page).Headers.Location.OriginalString)
        Next
        Dim unlicensed As New Site(licensed:=False)
        unlicensed.SignIn()
        For Each page In pages
            Assert.Equal("You are not allowed to see this page!", unlicensed.GetText(page))
        Next
        Dim notSuperAdmin As New Site
        notSuperAdmin.SignIn(type:="Admin")
        For Each handler In handlers
            Assert.Equal("", noSession.GetText(handler))
            Assert.Equal("", unlicensed.GetText(handler))
            ' Each handler must answer with an empty body without a session, without a licence, or
            ' for an agent whose type is Admin rather than SuperAdmin.
            Assert.Equal("", notSuperAdmin.GetText(handler))
        Next
        Dim superAdmin As New Site
        superAdmin.SignIn()
        Assert.Equal("pdf", superAdmin.GetText(handlers(0)))
    End Sub
End Class
