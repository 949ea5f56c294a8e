Imports System.Text.RegularExpressions

''' <summary>handlers/licensing/licCalc2023_genPDF.ashx: a month's PDF, generated and stored.</summary>
Public Class GenPdfTests

    ''' <summary>
    ''' Takes the pdf_guid value out of the handler's JSON answer. When the key is missing, the
    ''' failed match's group gives an empty string rather than throwing.
    ''' </summary>
    Private Shared Function PdfGUID(answer As String) As String
        Return Regex.Match(answer, """pdf_guid"":""(\w+)""").Groups(1).Value
    End Function

    <Fact>
    Public Sub CalranexMonthListsMaskedLicidsAtTheTierPriceAndDownloadsByteForByte()
        Dim d = AddDefinition(True, "")
        AddPoll(d.Scheme, "ab-cd-ef-gh-ij-0123456789000", True, "", #2024-05-03#)
        AddPoll(d.Scheme, "ab-cd-ef-gh-ij-0123456789000", True, "", #2024-05-20#)
        AddPoll(d.Scheme, "k1-k2-k3-k4-k5-k6", True, "", #2024-05-21#)
        AddPoll(d.Scheme, "other-month", True, "", #2024-06-01#)
        Dim site As New Site
        site.SignIn()

        Dim answer = site.GeneratePdf(d.Def, #2024-05-01#)
        ' The answer must be exactly this JSON, with year and month as numbers, even though
        ' Site.GeneratePdf sends them as strings.
        Assert.Matches($"^{{""pdf_guid"":""\w{{32}}"",""ext_sch_def_guid"":""{d.Def}"",""year"":2024,""month"":5}}$", answer)
        ' A lite definition's PDF is stored in license_calculation_calranex_pdf, keyed by its
        ' GUID, the scheme and the first day of the month. The download must return those bytes
        ' unchanged.
        Dim stored = Db.Query("SELECT PDF FROM license_calculation_calranex_pdf WHERE GUID=@0 AND SchemeGUID=@1 AND CalculationMonth='2024-05-01'", PdfGUID(answer), d.Scheme)
        Dim download = site.Download(PdfGUID(answer), d.Def, #2024-05-01#)
        Dim pdf = download.Content.ReadAsByteArrayAsync().Result
        Assert.Equal(CType(stored.Rows(0)(0), Byte()), pdf)
        ' The file name is built from the year, the month and the scheme description that
        ' AddDefinition writes ("Scheme " plus six characters). The quotes are trimmed because the
        ' header may quote the name.
        Assert.Equal($"calculation_2024_05_Scheme {d.Scheme.Substring(0, 6)}.pdf", download.Content.Headers.ContentDisposition.FileName.Trim(""""c))

        Dim text = Site.PdfText(pdf)
        Assert.Matches("Calculation for:\s+May 2024", text)
        Assert.Matches($"Partner:\s+Test customer\s+\[{d.Customer}\]", text)
        Assert.Matches("Sum License Keys:\s+2", text)
        Assert.Matches("Total amount for this month\s+\$6\.000", text)
        ' The expected masks replace the second and fifth groups with xx. A long last group is cut
        ' to x's plus two kept characters, while a short one such as k6 stays whole.
        Assert.Matches("ab-xx-ef-gh-xx-xxxxxxxx89\s+\$3\.000", text)
        Assert.Matches("k1-xx-k3-k4-xx-k6\s+\$3\.000", text)
        Assert.DoesNotContain("other-month", text)
    End Sub

    <Fact>
    Public Sub GeneralMonthCarriesLastMonthAndAddsThisMonthsLicences()
        Dim d = AddDefinition(False, "")
        ' Every May calculation row has unit price 1 and LicenceDate 2024-01-01. The June rows
        ' expected below show neither value, so neither is copied forward.
        Dim addCalc = Sub(key As String, qty As Integer) Db.Query("INSERT INTO ninja_keys_request_license_calculation (GUID, customerGUID, schemeGUID, InvoiceNumber, CustomerNumber, LicenseKey, UnitPrice, Quantity, CalculationDays, CalculationMonth, LicenceDate, DeletedDate, Billing) VALUES (@0, @1, @2, 'INV1', 'C1', @3, 1, @4, 30, '2024-05-01', '2024-01-01', '1899-12-31', 1)", NewGUID(), d.Customer, d.Scheme, key, qty)
        Dim addHistory = Sub(type As Integer, key As String, qty As Integer, created As Date) Db.Query("INSERT INTO ninja_keys_request_license_history (CustomerGUID, SchemeGUID, RequestType, InvoiceNumber, CustomerNumber, LicenseKey, Quantity, CreatedDate) VALUES (@0, @1, @2, 'INV1', 'C1', @3, @4, @5)", d.Customer, d.Scheme, type, key, qty, created)
        addCalc("K1-modified-two-months-ago", 5) : addHistory(1, "K1-modified-two-months-ago", 6, #2024-04-10#)
        addCalc("K2-modified-last-month", 12) : addHistory(1, "K2-modified-last-month", 12, #2024-05-10#)
        addCalc("K3-removed-last-month", 60) : addHistory(2, "K3-removed-last-month", 7, #2024-05-11#)
        addCalc("K4-carried-not-billed", 3)
        ' A ninja_keys_license_codes row with Billing 0 is what makes K4 appear unbilled in June,
        ' still at its own licence date.
        Db.Query("INSERT INTO ninja_keys_license_codes (CustomerGUID, SchemeGUID, InvoiceNumber, CustomerNumber, LicenseKey, LicenseDate, Billing) VALUES (@0, @1, 'INV1', 'C1', 'K4-carried-not-billed', '2023-01-15', 0)", d.Customer, d.Scheme)
        addHistory(0, "K5-added-on-16th", 2, #2024-06-16 10:00#)
        addHistory(0, "K6-added-with-no-quantity", 0, #2024-06-01#)
        addHistory(1, "K7-modified-this-month", 4, #2024-06-02#)
        Dim site As New Site
        site.SignIn()

        Dim answer = site.GeneratePdf(d.Def, #2024-06-01#)

        Dim rows = Db.Query("SELECT LicenseKey, Quantity, UnitPrice, CalculationDays, Billing, LicenceDate FROM ninja_keys_request_license_calculation WHERE schemeGUID=@0 AND CalculationMonth='2024-06-01' ORDER BY LicenseKey", d.Scheme).Rows.Cast(Of Data.DataRow).
            Select(Function(r) $"{r(0)} {r(1)} {r(2)} {r(3)} {r(4)} {CDate(r(5)):yyyy-MM-dd}").ToList
        ' K1 (history two months back) and K7 (modified in June) get no June row. K3 takes its
        ' history quantity 7, not May's 60. K5, added on 16 June, counts days 16 to 30 = 15.
        Assert.Equal({"K2-modified-last-month 12 2.5 30 True 1899-12-31",
                      "K3-removed-last-month 7 2 30 True 1899-12-31",
                      "K4-carried-not-billed 3 3 30 False 2023-01-15",
                      "K5-added-on-16th 2 3 15 True 2024-06-16",
                      "K6-added-with-no-quantity 0 999999999.99 30 True 2024-06-01"}, rows)
        ' A general definition's PDF is kept in the hardcopy table, keyed by customer as well as
        ' by scheme and month.
        Dim hardCopy = Db.Query("SELECT PDF FROM ninja_keys_request_license_calculation_hardcopy WHERE GUID=@0 AND CustomerGUID=@1 AND SchemeGUID=@2 AND CalculationMonth='2024-06-01'", PdfGUID(answer), d.Customer, d.Scheme)
        Dim pdf = site.Download(PdfGUID(answer), d.Def, #2024-06-01#).Content.ReadAsByteArrayAsync().Result
        Assert.Equal(CType(hardCopy.Rows(0)(0), Byte()), pdf)
        Dim text = Site.PdfText(pdf)
        ' The total is 12 × 2.5 + 7 × 2 + 2 × 3 × 15/30 = 30 + 14 + 3 = 47. K4 is not billed and
        ' K6 has quantity 0.
        Assert.Matches("Total amount for this month\s+\$47\.000", text)
        ' The row reads: invoice, customer number, key, two-digit quantity, unit price, start date
        ' as dd.MM.yyyy, days, and amount (2 × $3.000 × 15/30 = $3.000).
        Assert.Matches("INV1\s+C1\s+K5-added-on-16th\s+02\s+\$3\.000\s+16\.06\.2024\s+15\s+\$3\.000", text)
        Assert.Matches("K4-carried-not-billed.*not billed\s+30\s+\$0\.000", text)
    End Sub

    <Fact>
    Public Sub CurrentMonthIsKeptInTheTempTableOnceADay()
        Dim d = AddDefinition(True, "")
        Dim site As New Site
        site.SignIn()
        Dim month = FirstOfMonth(0)

        Dim first = PdfGUID(site.GeneratePdf(d.Def, month))
        Assert.Equal(first, PdfGUID(site.GeneratePdf(d.Def, month)))
        Assert.Equal(1, Db.Query("SELECT GUID FROM license_calculation_pdf_temp WHERE GUID=@0 AND SchemeGUID=@1 AND CreatedDate=CURDATE()", first, d.Scheme).Rows.Count)
        Assert.Equal(0, Db.Query("SELECT GUID FROM license_calculation_calranex_pdf WHERE SchemeGUID=@0", d.Scheme).Rows.Count)
        ' A scheme with no polls still yields a PDF, and its text says there is no data.
        Assert.Contains("No data to display", Site.PdfText(site.Download(first, d.Def, month).Content.ReadAsByteArrayAsync().Result))
    End Sub
End Class
