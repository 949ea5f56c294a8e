' This page lists monthly license calculation PDFs for a chosen customer and scheme, and lets the
' user download stored ones or request new ones. Init handlers load the session, rights and client
' script; the customer combo is filled from the scheme definitions, and picking a customer refills
' the scheme combo. The get button looks up the chosen definition and hands the results table to
' one of two renderers. Both renderers call DrawPDFIcon once per month, in ascending order, to
' build a cell. Each cell links either to a stored PDF or to a placeholder that the registered
' script turns into an AJAX request and then into a download link.
Imports SharedLibraries.Evaluation.License
Imports AutoprovConsts
Imports AutoprovLibs
Imports AutoprovLibs.ServerLicense
Imports Telerik.Web.UI
Imports Consts
Imports System.Data.SqlClient
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports HelpersObnorelPublic.Structures
Imports HelpersWWW.WWW

Partial Class editor_licensing_licenseCalculation2023bis
Inherits System.Web.UI.Page
Implements System.Web.SessionState.IRequiresSessionState

#Region " DB TABLES "

    ''' <summary>
    ''' Each name is resolved through DB.GetTableName by a shared field initializer, so the lookups
    ''' run once, the first time any member of this class is used.
    ''' </summary>
    Private Class DbTableNames
        Friend Shared license_calculation_external_scheme_definitions As String = DB.GetTableName(dbTables.license_calculation_external_scheme_definitions)
        Friend Shared licenseCodes As String = DB.GetTableName(dbTables.ninja_keys_license_codes)
        Friend Shared requestCustomers As String = DB.GetTableName(dbTables.requestCustomers)
        Friend Shared requestHistory As String = DB.GetTableName(dbTables.ninja_keys_request_license_history)
        Friend Shared requestCalculation As String = DB.GetTableName(dbTables.ninja_keys_request_license_calculation)
        Friend Shared requestCalculationHardcopy As String = DB.GetTableName(dbTables.ninja_keys_request_license_calculation_hardcopy)
        Friend Shared requestCalculationUpdates As String = DB.GetTableName(dbTables.requestCalculationUpdates)
        Friend Shared requestCalculationCancellations As String = DB.GetTableName(dbTables.requestCalculationCancellations)
        Friend Shared ninja_poll_incoming_month_distinct As String = DB.GetTableName(dbTables.ninja_poll_incoming_month_distinct)
        Friend Shared license_calculation_calranex_pdf As String = DB.GetTableName(dbTables.license_calculation_calranex_pdf)
    End Class

#End Region

#Region " PAGE DATA "

    ''' <summary>
    ''' Filled from the session in _initPage and read afterwards through vars.agent.
    ''' </summary>
    Protected vars As SessionVars
    ''' <summary>
    ''' Guard flag: _initPage is called from Page_Init and from both combo Init handlers, and in
    ''' ASP.NET child controls raise Init before the page does. Without the flag the rights check
    ''' and script registration would run up to three times per request.
    ''' </summary>
    Private _pageInitialized As Boolean = False
    Private pRightShow As Boolean = False
    Private pRightEdit As Boolean = False
    Private _license As Lic
    Private _IsWwwMyProvisioningSuperAdmin As Boolean = False

    Private Const pCss_remove As String = "css_licenseCalculation_remove"
    ''' <summary>
    ''' Marker class placed on placeholder links in DrawPDFIcon; the script's delegated click
    ''' handler matches only links that carry it, and removes it once a PDF URL has been set.
    ''' </summary>
    Private Const pCss_have_to_load As String = "css_have_to_load"
    Private Const pCss_loading As String = "css_have_loading"

#End Region

#Region " PAGE LOAD "

    Private Sub _initPage()
        If Not _pageInitialized Then
            _pageInitialized = True

            ' A missing session object or an empty agent GUID sends the user to the error page
            ' before any rights are evaluated.
            vars = DirectCast(Session("SessionVariables"), SessionVars)
            If vars Is Nothing OrElse vars.agent.GUID = "" Then Response.Redirect("../../editor/builder/error.aspx")

            _license = CType(HelpersAutoprov.Application.GetApplicationGlobalVariable("AppVarName_License"), Lic)

            With vars.agent
                ' Each right needs both the licensing feature enabled in the application license
                ' and the matching user right; And evaluates both operands.
                pRightShow = _license.Licensing.Enabled And PageRights.HasRight(vars.agent, UserRights.licensing_boxes_view)
                pRightEdit = _license.Licensing.Enabled And PageRights.HasRight(vars.agent, UserRights.licensing_boxes_edit)

                PageRights.HasPageRights(vars.agent, pRightShow, pRightEdit, "You are not allowed to see this page!", Nothing)

                _IsWwwMyProvisioningSuperAdmin = HelpersAutoprov.Common.IsMelvaRexSuperAdmin(_license.customerGUID, .AgentType)
            End With

            ' Called inside the guard, so the script block is registered once per request.
            LoadJS()
        End If 'PageInitialized
    End Sub

    Protected Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        _initPage()
    End Sub

#End Region

#Region " JAVASCRIPT LOADING "

    Private Sub LoadJS()
        Dim pdfUrl As String = "../../handlers/licensing/licCalc2023_genPDF.ashx"

        Dim str As New Text.StringBuilder

        str.AppendLine("$(function(){")
        str.AppendLine("     ")
        ' The handler is delegated from the results table, so it catches links that are rendered
        ' on later postbacks. Doubled braces escape literal braces for AppendFormat.
        str.AppendFormat("   $('#{0}').on('click', 'a.{1}', function(e){{", tbl_pdfResults.ClientID, pCss_have_to_load)
        str.AppendLine("         e.preventDefault();")
        ' Shows the loading icon while the request runs; the success callback replaces it.
        str.AppendFormat("       $('img', $(this)).attr('src', '{0}');", URLs.Images.Icons.x48.loading)
        str.AppendLine("         callAsync($(this));")
        str.AppendLine("     });")
        str.AppendLine("});")

        ' Assigned without a declaration keyword, so callAsync becomes a global that the click
        ' handler above can reach.
        str.AppendLine(" callAsync = function($link){")
        str.AppendLine("     let attr_year = $link.attr('data-year');")
        str.AppendLine("     let attr_month = $link.attr('data-month');")
        ' Reads the attributes that DrawPDFIcon writes on placeholder links; ext_sch_def_guid
        ' holds the definition GUID, not the scheme GUID.
        str.AppendLine("     let form_data = JSON.stringify({ext_sch_def_guid: $link.attr('ext_sch_def_guid'), year: attr_year, month: attr_month});")

        ' Today is taken on the server when the script is built. If the page is served in month M
        ' of year Y, only the link for Y/M gets the pdf_ icon after loading; every other month
        ' gets the plain pdf icon.
        str.AppendFormat("   let pdfIcon = (attr_year == {0} && attr_month == {1}) ? '{2}' : '{3}';", Today.Year, Today.Month, URLs.Images.Icons.x48.pdf_, URLs.Images.Icons.x48.pdf)

        str.AppendLine("     $.ajax({")
        str.AppendLine("         cache: false,")
        str.AppendLine("         dataType: 'json',")
        str.AppendLine("         contentType: 'application/json; charset=utf-8',")
        ' No type is given, so jQuery sends a GET and puts form_data into the query string as one
        ' JSON-encoded parameter.
        str.AppendLine("         data: {'form_data': form_data},")
        str.AppendFormat("       url: '{0}',", pdfUrl)
        ' The timeout is 240 seconds, written as a multiplication inside the script.
        str.AppendFormat("       timeout: {0}*1000,", 240)
        str.AppendLine("         success: function(data, status){")
        str.AppendLine("             console.info('resp_status', status);")
        str.AppendLine("             console.info('resp_data', data);")
        ' Removing the marker class stops the delegated handler from matching again, so the next
        ' click follows the new href.
        str.AppendFormat("           $link.removeClass('{0}');", pCss_have_to_load)
        ' The response must carry pdf_guid, ext_sch_def_guid, year and month. This URL has the
        ' same shape as the one built for existing reports in DrawPDFIcon.
        str.AppendFormat("           $link.attr('href', '{0}?guid=' + data.pdf_guid + '&ext_sch_def_guid=' + data.ext_sch_def_guid + '&y=' + data.year + '&m=' + data.month);", "../../handlers/licensing/licCalc2023_dlPDF.ashx")
        str.Append("                 $('img', $link).attr('src', pdfIcon)")
        str.AppendLine("         }")
        str.AppendLine("     });")
        str.AppendLine("}")

        Scripts.RegisterBlockHeader(str.ToString(), "js_editor_licensing_licenseCalculation")
    End Sub

#End Region

#Region " SCHEME LOADING SCHEMES DEFINITIONS "

    ''' <summary>
    ''' Fills the customer combo once per distinct CustomerGUID. The first definition found for a
    ''' customer, in CustomerDesc order, supplies the text. The blank item is inserted at index 0
    ''' after the loop so it is shown first. AutoPostBack makes a selection raise
    ''' SelectedIndexChanged on the server.
    ''' </summary>
    Protected Sub cmb_customers_Init(sender As Object, e As System.EventArgs) Handles cmb_customers.Init
        _initPage()

        Dim customers As New List(Of DBGenerics.license_calculation_external_scheme_definition)
        For Each x In DBData.GetExternalSchemeDefinitions_LISTOFOBJ.OrderBy(Function(y) y.CustomerDesc)
            If customers.Find(Function(y) y.CustomerGUID = x.CustomerGUID) Is Nothing Then
                customers.Add(x)
                cmb_customers.Items.Add(New Telerik.Web.UI.RadComboBoxItem(x.CustomerDesc, x.CustomerGUID))
            End If
        Next

        With cmb_customers
            .Width = Unit.Pixel(220)
            .Items.Insert(0, New Telerik.Web.UI.RadComboBoxItem)
            .AutoPostBack = True
        End With
    End Sub

    ''' <summary>
    ''' Reloads all definitions and keeps only those of the selected customer. For each one it adds
    ''' SchemeDesc as the text and the definition GUID as the value, which btn_get_Click later
    ''' matches against.
    ''' </summary>
    Protected Sub cmb_customers_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles cmb_customers.SelectedIndexChanged
        Dim customerguid As String = cmb_customers.SelectedItem.Value

        Dim definitions = DBData.GetExternalSchemeDefinitions_LISTOFOBJ()

        With cmb_schemes
            .Items.Clear()
            For Each x In definitions.FindAll(Function(y) y.CustomerGUID = customerguid)
                .Items.Add(New RadComboBoxItem(x.SchemeDesc, x.GUID))
            Next
            .Items.Insert(0, New Telerik.Web.UI.RadComboBoxItem())
        End With
    End Sub

    ''' <summary>
    ''' Only the blank first item and the width are set here; the schemes are added when a customer
    ''' is selected. Without AutoPostBack, a scheme choice is read only when the get button posts
    ''' back.
    ''' </summary>
    Protected Sub cmb_schemes_Init(sender As Object, e As EventArgs) Handles cmb_schemes.Init
        _initPage()
        With cmb_schemes
            .Width = Unit.Pixel(400)
            .Items.Insert(0, New Telerik.Web.UI.RadComboBoxItem)
        End With
    End Sub

#End Region

#Region " WORK IN PROGRESS "

    ''' <summary>
    ''' Rows are cleared first so that each click renders the chosen definition from scratch.
    ''' </summary>
    Private Sub btn_get_Click(sender As Object, e As EventArgs) Handles btn_get.Click
        tbl_pdfResults.Rows.Clear()

        Dim externalschemeDefinitions As List(Of DBGenerics.license_calculation_external_scheme_definition) = DBData.GetExternalSchemeDefinitions_LISTOFOBJ
        Dim ExternalSchemeDefinition As DBGenerics.license_calculation_external_scheme_definition = externalschemeDefinitions.Find(Function(x) x.GUID = cmb_schemes.SelectedItem.Value)
        ' A blank or unmatched scheme selection finds no definition and leaves the table empty.
        If ExternalSchemeDefinition Is Nothing Then Return
        ' The two conditions are complements, so exactly one renderer runs. Example: IsLite False
        ' with level "basic" goes to CalranexLiteAndBasicCalculation; IsLite False with an empty
        ' level goes to GeneralCalculation.
        If ExternalSchemeDefinition.IsLite Or Not String.IsNullOrEmpty(ExternalSchemeDefinition.LicenseLevelOfProduct) Then CalranexLiteAndBasicCalculation.Render(tbl_pdfResults, ExternalSchemeDefinition)
        If Not ExternalSchemeDefinition.IsLite And String.IsNullOrEmpty(ExternalSchemeDefinition.LicenseLevelOfProduct) Then GeneralCalculation.Render(tbl_pdfResults, ExternalSchemeDefinition)
    End Sub

#End Region

#Region " DB DATA SELECTION "

    Private Class DBData

        ''' <summary>
        ''' Turns Nothing into an empty string, then doubles backslashes and single quotes so the
        ''' value can sit inside a quoted SQL literal. Example: a'b\c becomes a''b\\c.
        ''' </summary>
        Private Shared Function SqlText(value As String) As String
            Return If(value, String.Empty).Replace("\", "\\").Replace("'", "''")
        End Function

        ''' <summary>
        ''' load all information about scheme and customers
        ''' </summary>
        Friend Shared Function GetExternalSchemeDefinitions_DATATABLE() As System.Data.DataTable

            ' Selects every column of every definition, sorted by CustomerDesc ascending, with no
            ' filter.
            Return SQL2.SELECT_FROM_TABLE(DbTableNames.license_calculation_external_scheme_definitions, "*", "CustomerDesc", SQL2.OrderBY.ASC, "", 0)
        End Function

        Friend Shared Function GetExternalSchemeDefinitions_LISTOFOBJ() As List(Of DBGenerics.license_calculation_external_scheme_definition)
            Return Data.DataTableToList(Of DBGenerics.license_calculation_external_scheme_definition)(GetExternalSchemeDefinitions_DATATABLE)
        End Function

        ''' <summary>
        ''' The earliest CreatedDate in the request history for this customer and scheme. ORDER BY
        ''' and LIMIT are appended to the where text so that a single row is scalar-selected.
        ''' GeneralCalculation treats a result with a year before 1900 as no history.
        ''' </summary>
        Friend Shared Function GetCalculationStart(customerGUID As String, schemeGUID As String) As DateTime
            Dim where As String = $"CustomerGUID='{SqlText(customerGUID)}' AND SchemeGUID='{SqlText(schemeGUID)}' ORDER BY CreatedDate ASC LIMIT 1"

            Return CDate(SQL2.SELECT_SCALAR_FROM_TABLE(DbTableNames.requestHistory, "CreatedDate", where, GetType(DateTime)))
        End Function

        Friend Shared Function GetDistinctDates_poll_incoming_month_distinct(schemeGUID As String, isLite As Boolean, licenseLevelOfProduct As String) As List(Of DateTime)
            ' Builds one first-of-month date per distinct year/month pair. Example: year Y and
            ' month M give 'Y-M-1', which is converted to a DATE.
            Dim cols As String = "DISTINCT(CONVERT(CONCAT(CreatedDateYear, '-', CreatedDateMonth, '-1'), DATE)) AS CalcDate"
            Dim where As New ArrayList
            ' Lite schemes filter on IsLite=1 and ignore the level. Other schemes filter on the
            ' level only when it is not empty. The scheme filter is always added.
            If isLite Then where.Add("IsLite=1") Else If Not String.IsNullOrEmpty(licenseLevelOfProduct) Then where.Add($"LicenseLevelOfProduct='{SqlText(licenseLevelOfProduct)}'")
            where.Add($"SchemeGUID='{SqlText(schemeGUID)}'")
            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(DbTableNames.ninja_poll_incoming_month_distinct, cols, "CalcDate", SQL2.OrderBY.ASC, where, 0)

            Dim dates As New List(Of DateTime)

            For Each x As DataRow In dt.Rows
                ' Only the CalcDate column is selected, so column 0 is the month date.
                dates.Add(CDate(x(0)))
            Next

            Return dates
        End Function

        ''' <summary>
        ''' Stored Calranex PDFs for one scheme and level. The renderer matches them by exact
        ''' CalculationMonth equality, so a stored month has to equal the first-of-month date built
        ''' above.
        ''' </summary>
        Friend Shared Function GetHardCopies_LICENSE_CALCULATION_CALRANEX_PDF(schemeGUID As String, licenseLevelOfProduct As String) As List(Of DBGenerics.LICENSE_CALCULATION_CALRANEX_PDF)
            Dim cols As String = "GUID, LicenseLevelOfProduct, CalculationMonth"
            Dim where As New ArrayList
            where.Add($"SchemeGUID='{SqlText(schemeGUID)}'")
            where.Add($"LicenseLevelOfProduct='{SqlText(licenseLevelOfProduct)}'")
            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(DbTableNames.license_calculation_calranex_pdf, cols, "", SQL2.OrderBY.None, where, 0)

            Return Data.DataTableToList(Of DBGenerics.LICENSE_CALCULATION_CALRANEX_PDF)(dt)
        End Function

        ''' <summary>
        ''' Stored PDFs for general schemes, keyed by customer and scheme; the renderer matches them
        ''' by year and month only.
        ''' </summary>
        Friend Shared Function GetHardCopies_REQUEST_CALCULATION_HARD_COPY(customerGUID As String, schemeGUID As String) As List(Of DBGenerics.REQUEST_CALCULATION_HARD_COPY)

            Dim cols As String = "GUID, CalculationMonth"
            Dim where As New ArrayList
            where.Add($"CustomerGUID='{SqlText(customerGUID)}'")
            where.Add($"SchemeGUID='{SqlText(schemeGUID)}'")
            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(DbTableNames.requestCalculationHardcopy, cols, "", SQL2.OrderBY.None, where, 0)

            Return Data.DataTableToList(Of DBGenerics.REQUEST_CALCULATION_HARD_COPY)(dt)
        End Function

    End Class

    ''' <summary>
    ''' Row shapes filled by Data.DataTableToList from the query results.
    ''' </summary>
    Private Class DBGenerics

        Friend Class license_calculation_external_scheme_definition
            Public Property GUID As String
            Public Property CustomerGUID As String
            Public Property CustomerDesc As String
            Public Property SchemeGUID As String
            Public Property SchemeDesc As String
            Public Property IsLite As Boolean
            Public Property LicenseLevelOfProduct As String
        End Class

        Friend Class REQUEST_CALCULATION_HARD_COPY
            Public Property GUID As String
            Public Property CustomerGUID As String
            Public Property SchemeGUID As String
            Public Property CalculationMonth As DateTime
        End Class

        Friend Class LICENSE_CALCULATION_CALRANEX_PDF
            Public Property GUID As String
            Public Property SchemeGUID As String
            Public Property LicenseLevelOfProduct As String 'lite, basic, premier
            Public Property CalculationMonth As DateTime
        End Class
    End Class

#End Region

#Region " RENDERING "

    Private Class GeneralCalculation

        ''' <summary>
        ''' Draws one cell for every month from the first request-history month through the current
        ''' month, with a row per year. Example: start in month 10 of year Y and today in month 2 of
        ''' Y+1 gives months 10 to 12 of Y and months 1 to 2 of Y+1, which is five cells in two
        ''' rows.
        ''' </summary>
        Friend Shared Sub Render(tbl_pdfResults As Table, ExternalSchemeDefinition As DBGenerics.license_calculation_external_scheme_definition)
            Dim start As DateTime = DBData.GetCalculationStart(ExternalSchemeDefinition.CustomerGUID, ExternalSchemeDefinition.SchemeGUID)
            ' The last second of the current month; only its year and month are used as the loop
            ' bounds.
            Dim [end] As DateTime = New DateTime(Today.Year, Today.Month, 1).AddMonths(1).AddSeconds(-1)
            If start.Year > 1899 Then
                Dim year_start As Integer, year_end As Integer
                Dim hard_copies As List(Of DBGenerics.REQUEST_CALCULATION_HARD_COPY) = DBData.GetHardCopies_REQUEST_CALCULATION_HARD_COPY(ExternalSchemeDefinition.CustomerGUID, ExternalSchemeDefinition.SchemeGUID)
                For y As Integer = start.Year To [end].Year
                    year_start = CInt(IIf(y = start.Year, start.Month, 1))
                    year_end = CInt(IIf(y = [end].Year, [end].Month, 12))
                    For m As Integer = year_start To year_end
                        Dim pdfGUID As String = ""

                        ' If several stored PDFs share a year and month, Find returns the first.
                        Dim hardCopy As DBGenerics.REQUEST_CALCULATION_HARD_COPY = hard_copies.Find(Function(x) x.CalculationMonth.Year = y And x.CalculationMonth.Month = m)
                        If hardCopy IsNot Nothing Then pdfGUID = hardCopy.GUID
                        Rendering.DrawPDFIcon(tbl_pdfResults, ExternalSchemeDefinition, pdfGUID, y, m)
                    Next
                Next
            Else
                ' The table class is set here as well because DrawPDFIcon, which normally sets
                ' it, is not called on this path.
                tbl_pdfResults.CssClass = "tbl_PdfResults"
                HTML.AddTD(tbl_pdfResults, True, "no data available. request history is empty for the scheme!", "empty-scheme-data", String.Empty)
            End If

            ' Pads the edge rows so that months line up in twelve columns. In the example above,
            ' row one has three cells, so nine empty cells are inserted at the front and month 10
            ' lands in column 10. Row two gets ten cells appended. A single row is not padded.
            If tbl_pdfResults.Rows.Count > 1 Then
                ' The loop runs 12 minus the current cell count times; a full row adds nothing.
                For x As Integer = tbl_pdfResults.Rows(0).Cells.Count + 1 To 12
                    tbl_pdfResults.Rows(0).Cells.AddAt(0, New TableCell)
                Next

                For x As Integer = tbl_pdfResults.Rows(tbl_pdfResults.Rows.Count - 1).Cells.Count + 1 To 12
                    tbl_pdfResults.Rows(tbl_pdfResults.Rows.Count - 1).Cells.Add(New TableCell)
                Next
            End If
        End Sub

    End Class

    Private Class CalranexLiteAndBasicCalculation

        ''' <summary>
        ''' Draws a cell only for months that have polling data, in ascending date order. Months
        ''' with no data are skipped rather than shown as gaps, and rows are not padded.
        ''' </summary>
        Friend Shared Sub Render(tbl_pdfResults As Table, ExternalSchemeDefinition As DBGenerics.license_calculation_external_scheme_definition)
            Dim distinct_dates As List(Of DateTime) = DBData.GetDistinctDates_poll_incoming_month_distinct(ExternalSchemeDefinition.SchemeGUID, ExternalSchemeDefinition.IsLite, ExternalSchemeDefinition.LicenseLevelOfProduct)
            Dim hard_copies As List(Of DBGenerics.LICENSE_CALCULATION_CALRANEX_PDF) = DBData.GetHardCopies_LICENSE_CALCULATION_CALRANEX_PDF(ExternalSchemeDefinition.SchemeGUID, ExternalSchemeDefinition.LicenseLevelOfProduct)
            For Each calcDate As DateTime In distinct_dates
                Dim pdfGUID As String = String.Empty
                ' Exact DateTime equality, so the stored CalculationMonth must carry no time part
                ' to match.
                Dim hardCopy As DBGenerics.LICENSE_CALCULATION_CALRANEX_PDF = hard_copies.Find(Function(x) x.CalculationMonth = calcDate)
                If hardCopy IsNot Nothing Then pdfGUID = hardCopy.GUID
                Rendering.DrawPDFIcon(tbl_pdfResults, ExternalSchemeDefinition, pdfGUID, calcDate.Year, calcDate.Month)
            Next
        End Sub

    End Class

    Private Class Rendering

        ''' <summary>
        ''' Appends a month cell to the last row, and opens a new row whenever the year differs from
        ''' that row's data-year. Callers therefore have to pass months grouped by year in order;
        ''' otherwise a year would be split across rows. The table class is set on every call.
        ''' </summary>
        Friend Shared Sub DrawPDFIcon(tbl_pdfResults As Table, ExternalSchemeDefinition As DBGenerics.license_calculation_external_scheme_definition, pdfGUID As String, year As Integer, month As Integer)
            tbl_pdfResults.CssClass = "tbl_PdfResults"

            ' Attributes store values as strings, so the year is compared through CStr.
            If tbl_pdfResults.Rows.Count = 0 OrElse tbl_pdfResults.Rows(tbl_pdfResults.Rows.Count - 1).Attributes("data-year") <> CStr(year) Then
                Dim tr As New TableRow()
                tr.Attributes.Add("data-year", year)
                tbl_pdfResults.Rows.Add(tr)
            End If
            Dim td As New TableCell()
            tbl_pdfResults.Rows(tbl_pdfResults.Rows.Count - 1).Cells.Add(td)
            td.HorizontalAlign = HorizontalAlign.Center

            Dim div_defs_container As New HtmlControls.HtmlGenericControl("div")
            td.Controls.Add(div_defs_container)
            div_defs_container.Attributes.Add("class", "div_month")

            Dim btn_dl_pdf As New HyperLink()
            btn_dl_pdf.Attributes.Clear()
            HTML.RemoveCssClass(btn_dl_pdf, pCss_have_to_load)
            div_defs_container.Controls.Add(btn_dl_pdf)

            ' There are three outcomes. A stored PDF gives a direct download link with the pdf
            ' icon. No PDF with a SchemeGUID set gives a '#' placeholder with the marker class,
            ' the data attributes and the sync icon. Otherwise the link has no URL and no image,
            ' only the label.
            If Not String.IsNullOrEmpty(pdfGUID) Then
                btn_dl_pdf.NavigateUrl = $"{"../../handlers/licensing/licCalc2023_dlPDF.ashx"}?guid={pdfGUID}&ext_sch_def_guid={ExternalSchemeDefinition.GUID}&y={year}&m={month}"
            Else
                If Not String.IsNullOrEmpty(ExternalSchemeDefinition.SchemeGUID) Then
                    btn_dl_pdf.NavigateUrl = "#"
                    btn_dl_pdf.CssClass = pCss_have_to_load
                    ' The attribute name must match what callAsync reads; the handler receives the
                    ' definition GUID.
                    btn_dl_pdf.Attributes.Add("ext_sch_def_guid", ExternalSchemeDefinition.GUID)
                    btn_dl_pdf.Attributes.Add("data-year", year)
                    btn_dl_pdf.Attributes.Add("data-month", month)
                End If
            End If

            ' Spaces become underscores; '#' and an empty URL are unchanged.
            btn_dl_pdf.NavigateUrl = Replace(btn_dl_pdf.NavigateUrl, " ", "_")

            ' New tab for both stored links and links that the script fills in later.
            btn_dl_pdf.Target = "_blank"

            Dim div_img As New HtmlControls.HtmlGenericControl("div")
            btn_dl_pdf.Controls.Add(div_img)

            Dim img As New Image
            div_img.Controls.Add(img)
            If Not String.IsNullOrEmpty(pdfGUID) Then
                img.ImageUrl = URLs.Images.Icons.x48.pdf
            Else
                If Not String.IsNullOrEmpty(ExternalSchemeDefinition.SchemeGUID) Then
                    img.ImageUrl = URLs.Images.Icons.x48.sync_
                End If
            End If

            Dim div_year As New HtmlControls.HtmlGenericControl("div")
            btn_dl_pdf.Controls.Add(div_year)

            Dim lit_calc As New Literal
            div_year.Controls.Add(lit_calc)
            ' Label with a two-digit month, for example month 3 of year Y shows as 03/Y.
            lit_calc.Text = $"{month:00}/{year}"
        End Sub

    End Class

#End Region

#Region " HELPERS "

    ''' <summary>
    ''' Replaces every character that Path.GetInvalidFileNameChars reports with an underscore.
    ''' Example on Windows: a:b?.pdf becomes a_b_.pdf.
    ''' </summary>
    Private Shared Function RemoveInvalidFileNameChars(fileName As String) As String
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            fileName = fileName.Replace(c, "_")
        Next
        Return fileName
    End Function

#End Region

End Class
