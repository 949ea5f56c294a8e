' Lists one icon per past calculation month for a chosen product scheme, each icon linking to a
' stored PDF or to a script that asks a handler to generate one. On Init, the page loads the
' session and application license, checks rights, tags the three buttons with scheme and
' product-level attributes, and registers the client script. A button click reads those attributes
' back and matches them against scheme definitions loaded from an XML file. It then queries the
' scheme's distinct past months and its stored PDFs, and draws one table cell per month. Cells
' without a stored PDF carry data attributes that the script posts to the generation handler,
' after which it repoints the link to the download handler.
Imports AutoprovConsts
Imports AutoprovLibs
Imports AutoprovLibs.v2.Structures
Imports AutoprovLibs.v2017
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports HelpersObnorelTelerik
Imports System.Text
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Partial Class editor_licensing_licenseCalculation2023
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region "consts"
    Private Const pCss_remove As String = "css_licenseCalculation_remove"
    ''' <summary>
    ''' Marks links whose PDF is not stored yet. The script intercepts clicks only on links with
    ''' this class and removes it after a successful reply, so later clicks follow the new href.
    ''' </summary>
    Private Const pCss_have_to_load As String = "css_have_to_load"
    Private Const pCss_loading As String = "css_have_loading"
#End Region

#Region "pages 'lifecycle'"
    ''' <summary>
    ''' Session state read from the "SessionVariables" entry; the agent it holds drives the rights
    ''' checks.
    ''' </summary>
    Protected vars As SessionVars
    ''' <summary>
    ''' Guards _initPage so its work runs only once per page instance.
    ''' </summary>
    Private pPageInitialized As Boolean = False
    ''' <summary>
    ''' Both rights need licensing enabled in the application license as well as the agent's page
    ''' right.
    ''' </summary>
    Private pRightShow As Boolean = False
    Private pRightEdit As Boolean = False
    Private pLicense As ServerLicense.Lic
    Private pIsWwwMyProvisioningSuperAdmin As Boolean = False

    ''' <summary>
    ''' A missing session or an empty agent GUID sends the request to the error page before any
    ''' license or rights lookup. Response.Redirect ends the response by default, so the later steps
    ''' do not run for such requests.
    ''' </summary>
    Private Sub _initPage()
        If pPageInitialized Then
            Exit Sub
        End If

        pPageInitialized = True

        vars = CType(Session("SessionVariables"), SessionVars)
        If vars Is Nothing OrElse vars.agent.GUID = "" Then
            Response.Redirect("../../editor/builder/error.aspx")
        End If

        pLicense = CType(HelpersAutoprov.Application.GetApplicationGlobalVariable("AppVarName_License"), ServerLicense.Lic)

        pRightShow = pLicense.Licensing.Enabled And (PageRights.HasRight(vars.agent, pageRightsEnum.licensing_diagramUsers_show))
        pRightEdit = pLicense.Licensing.Enabled And (PageRights.HasRight(vars.agent, pageRightsEnum.licensing_diagramUsers_edit))

        Call PageRights.HasPageRights(vars.agent, pRightShow, pRightEdit, "You are not allowed to see this page!", Nothing)

        pIsWwwMyProvisioningSuperAdmin = HelpersAutoprov.Common.IsMelvaRexSuperAdmin(pLicense.customerGUID, vars.agent.AgentType)

        ' Runs during Init so that the button attributes exist when btn_get_Click reads them back
        ' on the postback.
        LoadObjects()
        LoadJS()
    End Sub

    Private Sub editor_licensing_licenseCalculation2023_Init(sender As Object, e As EventArgs) Handles Me.Init
        _initPage()
    End Sub
#End Region

    ''' <summary>
    ''' Gives the enum member's name, e.g. "Calranex_Webex_Basic". That string is compared with the
    ''' LicenseLevelOfProduct of XML scheme definitions and used in database filters.
    ''' </summary>
    Private Function GetLicenseLevelOfProductName(licenseLevelOfProduct As Cloud.Enums.LicenseLevelOfProduct) As String
        Return System.Enum.GetName(GetType(Cloud.Enums.LicenseLevelOfProduct), licenseLevelOfProduct)
    End Function

    ''' <summary>
    ''' The lite button carries data-is-lite and no product level. The basic and trial buttons share
    ''' one scheme GUID and differ only by product level, which is what later separates their
    ''' schemes, months and PDFs.
    ''' </summary>
    Private Sub LoadObjects()
        With btn_get_calranex_lite
            .Attributes.Add("data-is-lite", True)
            .Attributes.Add("data-scheme-guid", "e9a06be042034f458c57b45e3be4ec9d")
        End With
        With btn_get_calranex_basic
            .Attributes.Add("data-license-level-of-product", GetLicenseLevelOfProductName(Cloud.Enums.LicenseLevelOfProduct.Calranex_Webex_Basic))
            .Attributes.Add("data-scheme-guid", "52d6b4a076e845b8b87154542a5de815")
        End With
        With btn_get_calranex_trial
            .Attributes.Add("data-license-level-of-product", GetLicenseLevelOfProductName(Cloud.Enums.LicenseLevelOfProduct.Calranex_Webex_Trial))
            .Attributes.Add("data-scheme-guid", "52d6b4a076e845b8b87154542a5de815")
        End With
    End Sub

    ''' <summary>
    ''' Table names resolved through DB.GetTableName when this class is first used, then shared by
    ''' both query functions.
    ''' </summary>
    Private Class DBTables
        Friend Shared ninja_poll_incoming_month_distinct As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_incoming_month_distinct)
        Friend Shared license_calculation_calranex_pdf As String = DB.GetTableName(AutoprovConsts.dbTables.license_calculation_calranex_pdf)
    End Class

#Region "js"
    ''' <summary>
    ''' Builds the client script as text. Doubled braces in the format strings produce literal
    ''' JavaScript braces.
    ''' </summary>
    Private Sub LoadJS()
        Dim handlerPath As String = "../../handlers/licensing/licCalc2023_genPDF.ashx"

        Dim script As New StringBuilder

        script.AppendLine("$(function(){")
        script.AppendLine("     ")
        ' The handler is delegated on the results table and filters by class, so it covers every
        ' month link the table holds.
        script.AppendFormat("   $('#{0}').on('click', 'a.{1}', function(e){{", tbl_pdfResults.ClientID, pCss_have_to_load)
        script.AppendLine("         e.preventDefault();")
        script.AppendFormat("       $('img', $(this)).attr('src', '{0}');", Consts.URLs.Images.Icons.x48.loading)
        script.AppendLine("         callAsync($(this));")
        script.AppendLine("     });")
        script.AppendLine("});")
        script.AppendLine(" callAsync = function($link){")
        ' Sends only the scheme definition GUID, year and month, packed as one JSON string in a
        ' form_data parameter. The link's lite and product-level attributes are not sent.
        script.AppendLine("     let form_data = JSON.stringify({ext_sch_def_guid: $link.attr('data-ext-sch-def-guid'), year: $link.attr('data-year'), month: $link.attr('data-month')});")
        script.AppendLine("     $.ajax({")
        ' With cache false, jQuery adds a timestamp parameter to the request so each call reaches
        ' the handler.
        script.AppendLine("         cache: false,")
        script.AppendLine("         dataType: 'json',")
        script.AppendLine("         contentType: 'application/json; charset=utf-8',")
        script.AppendLine("         data: {'form_data': form_data},")
        script.AppendFormat("       url: '{0}',", handlerPath)
        ' Renders as 60*1000, a 60000 ms limit for PDF generation.
        script.AppendFormat("       timeout: {0}*1000,", 60)
        script.AppendLine("         success: function(data, status){")
        script.AppendLine("             console.info('resp_status', status);")
        script.AppendLine("             console.info('resp_data', data);")
        script.AppendFormat("           $link.removeClass('{0}');", pCss_have_to_load)
        ' Uses the same query-string layout that DrawPDFIcon writes for stored PDFs, filled from
        ' the handler's JSON reply.
        script.AppendFormat("           $link.attr('href', '{0}?guid=' + data.pdf_guid + '&ext_sch_def_guid=' + data.ext_sch_def_guid + '&y=' + data.year + '&m=' + data.month);", "../../handlers/licensing/licCalc2023_dlPDF.ashx")
        script.AppendFormat("           $('img', $link).attr('src', '{0}')", Consts.URLs.Images.Icons.x48.pdf)
        script.AppendLine("         }")
        script.AppendLine("     });")
        script.AppendLine("}")


        Scripts.RegisterBlockHeader(script.ToString, "js_editor_licensing_licenseCalculation")

    End Sub

#End Region

    ''' <summary>
    ''' Shared by all three buttons; the sender's attributes alone decide which scheme is shown.
    ''' </summary>
    Private Sub btn_get_Click(sender As Object, e As EventArgs) Handles btn_get_calranex_lite.Click, btn_get_calranex_basic.Click, btn_get_calranex_trial.Click
        Dim btn As Button = CType(sender, Button)
        Dim schemeGUID As String = btn.Attributes("data-scheme-guid")
        ' True only when the attribute equals True.ToString ("True"). The basic and trial buttons
        ' have no such attribute, so they take the product-level path.
        Dim isLite As Boolean = HelpersObnorelPublic.Common.StringsEqual(btn.Attributes("data-is-lite"), True.ToString)

        Dim licenseLevelOfProduct As String = btn.Attributes("data-license-level-of-product")


        ' An XML file that fails to load yields an empty list here, and the click draws nothing.
        Dim allSchemes As List(Of SchemeDefinition) = GetCalranexSchemeDefinitions()
        If allSchemes.Count = 0 Then
            Exit Sub
        End If

        Dim foundScheme As SchemeDefinition = Nothing

        ' Lite schemes match on scheme GUID plus the IsLite flag. Others need the exact
        ' product-level name, e.g. "Calranex_Webex_Trial" for the trial button.
        If isLite Then
            foundScheme = allSchemes.Find(Function(x) x.SchemeGUID = schemeGUID And x.IsLite)
        Else
            foundScheme = allSchemes.Find(Function(x) x.SchemeGUID = schemeGUID And x.LicenseLevelOfProduct = licenseLevelOfProduct)
        End If

        If foundScheme Is Nothing Then
            Exit Sub
        End If

        Dim distinctDates As List(Of Date) = GetDistinctDates(schemeGUID, isLite, licenseLevelOfProduct)
        ' For the lite button the product level is Nothing, which formats as an empty string, so
        ' stored PDFs are looked up with LicenseLevelOfProduct=''.
        Dim hardCopies As List(Of LICENSE_CALCULATION_CALRANEX_PDF) = GetHardCopies(schemeGUID, licenseLevelOfProduct)

        For Each calcDate In distinctDates
            ' A PDF matches only when its stored CalculationMonth equals the first-of-month date
            ' from GetDistinctDates exactly.
            Dim match = hardCopies.Find(Function(x) x.CalculationMonth = calcDate)
            Dim hardCopyGuid As String = String.Empty
            If match IsNot Nothing Then hardCopyGuid = match.GUID

            ' Passes the definition's own GUID, not the scheme GUID, as the extern scheme
            ' definition GUID the handlers receive.
            Rendering.DrawPDFIcon(tbl_pdfResults, hardCopyGuid, foundScheme.GUID, isLite, licenseLevelOfProduct, calcDate.Year, calcDate.Month, foundScheme.CustomerDescription, foundScheme.SchemeDescription)
        Next
    End Sub

    ''' <summary>
    ''' Reads extern_scheme_definitions.xml from the folder named by the NinjaAutoprovAppData app
    ''' setting, relative to the application root.
    ''' </summary>
    Private Function GetExternSchemesFromXML() As ExternSchemesDefinition
        Dim exErr As Exception = Nothing
        Dim fName As String = "extern_scheme_definitions.xml"
        Dim calcDir As String = IO.Path.Combine(System.Web.HttpRuntime.AppDomainAppPath, System.Configuration.ConfigurationManager.AppSettings("NinjaAutoprovAppData"))
        Dim fullFPath As String = IO.Path.Combine(calcDir, fName)
        Dim _xml As String = InOut.ReadTextData(fullFPath, exErr)

        Dim _elementName As String = "extern_schemes"
        Dim exDeserialize As Exception = Nothing

        ' Deserializes from the "extern_schemes" element. A read error yields an empty string
        ' here, and the check below then discards the result.
        Dim retval As ExternSchemesDefinition = HelpersObnorelPublic.Data.XMLtoGeneric(Of ExternSchemesDefinition)(_xml, _elementName, exDeserialize)
        ' A file that can't be read or deserialized gives no scheme definitions.
        If exErr IsNot Nothing OrElse exDeserialize IsNot Nothing Then Return New ExternSchemesDefinition
        Return retval
    End Function

    ''' <summary>
    ''' Flattens customers and their schemes into one list, copying the customer's GUID and
    ''' description onto each scheme. Only schemes with a product level or the lite flag are kept.
    ''' </summary>
    Private Function GetCalranexSchemeDefinitions() As List(Of SchemeDefinition)
        Dim retval As New List(Of SchemeDefinition)

        ' first - load list of schemes from xml, updated via other page
        Dim all_external_schemes As ExternSchemesDefinition = GetExternSchemesFromXML()

        For Each customer In all_external_schemes.Customers
            For Each exScheme In customer.ExternSchemes.FindAll(Function(x) Not String.IsNullOrEmpty(x.LicenseLevelOfProduct) Or x.IsLite)
                retval.Add(New SchemeDefinition With {
                           .GUID = exScheme.GUID,
                           .CustomerGUID = customer.CustomerGUID,
                           .CustomerDescription = customer.Description,
                           .SchemeGUID = exScheme.SchemeGUID,
                           .SchemeDescription = exScheme.Description,
                           .LicenseLevelOfProduct = exScheme.LicenseLevelOfProduct,
                           .IsLite = exScheme.IsLite
                           })
            Next
        Next

        Return retval
    End Function

    ''' <summary>
    ''' GUID identifies one extern scheme entry, while SchemeGUID is the scheme it refers to.
    ''' Several entries can share a SchemeGUID.
    ''' </summary>
    Private Class SchemeDefinition
        Friend Property GUID As String
        Friend Property CustomerGUID As String
        Friend Property CustomerDescription As String
        Friend Property SchemeGUID As String
        Friend Property SchemeDescription As String
        Friend Property LicenseLevelOfProduct As String
        Friend Property IsLite As Boolean
    End Class

    ''' <summary>
    ''' Row shape filled by DataTableToList from the columns GetHardCopies selects. SchemeGUID is
    ''' not selected, so it stays Nothing.
    ''' </summary>
    Friend Class LICENSE_CALCULATION_CALRANEX_PDF
        Public Property GUID As String
        Public Property SchemeGUID As String
        Public Property LicenseLevelOfProduct As String
        Public Property CalculationMonth As Date
        Public Property DataLength As Integer
    End Class

    Private Class Rendering
        ''' <summary>
        ''' Appends one cell to the last row and starts a new row whenever the year differs from
        ''' that row's data-year. With ascending dates this gives one row per year, e.g. months 11,
        ''' 12 and then 1 of the next year make a row of two cells and a row of one.
        ''' </summary>
        Friend Shared Sub DrawPDFIcon(tbl_pdfResults As Table, pdfGUID As String, extSchDefGUID As String, isLite As Boolean, licenseLevelOfProduct As String, year As Integer, month As Integer, customerDesc As String, schemeDesc As String)
            tbl_pdfResults.CssClass = "tbl_PdfResults"

            ' The row's data-year was stored from an Integer, so the comparison goes through
            ' CStr(year) on both sides.
            If tbl_pdfResults.Rows.Count = 0 OrElse tbl_pdfResults.Rows(tbl_pdfResults.Rows.Count - 1).Attributes("data-year") <> CStr(year) Then
                Dim trRow As New TableRow
                trRow.Attributes.Add("data-year", year)
                tbl_pdfResults.Rows.Add(trRow)
            End If

            Dim tCell As New TableCell
            tbl_pdfResults.Rows(tbl_pdfResults.Rows.Count - 1).Cells.Add(tCell)

            tCell.HorizontalAlign = HorizontalAlign.Center

            Dim div_month As New HtmlGenericControl("div")
            tCell.Controls.Add(div_month)
            div_month.Attributes.Add("class", "div_month")

            Dim dl As New HyperLink
            div_month.Controls.Add(dl)
            ' A stored PDF links directly to the download handler. Otherwise, given a definition
            ' GUID, the link becomes a placeholder the script fills in.
            If Not String.IsNullOrEmpty(pdfGUID) Then
                dl.NavigateUrl = String.Format("{0}?guid={1}&ext_sch_def_guid={2}&y={3}&m={4}", "../../handlers/licensing/licCalc2023_dlPDF.ashx", pdfGUID, extSchDefGUID, year, month)
            ElseIf Not String.IsNullOrEmpty(extSchDefGUID) Then
                dl.NavigateUrl = "#"
                dl.CssClass = pCss_have_to_load
                dl.Attributes.Add("data-ext-sch-def-guid", extSchDefGUID)
                dl.Attributes.Add("data-year", year)
                dl.Attributes.Add("data-month", month)
                ' Lower-cased to "true" or "false" for the client side.
                dl.Attributes.Add("data-is-lite", isLite.ToString.ToLower)
                dl.Attributes.Add("data-license-level-of-product", licenseLevelOfProduct)
            End If
            ' Spaces anywhere in the URL become underscores.
            ' When neither GUID is set, the URL stays empty and the icon has no image.
            dl.NavigateUrl = Replace(dl.NavigateUrl, " ", "_")
            dl.Target = "_blank"

            Dim divIcon As New HtmlGenericControl("div")
            dl.Controls.Add(divIcon)

            Dim img As New System.Web.UI.WebControls.Image
            divIcon.Controls.Add(img)
            If Not String.IsNullOrEmpty(pdfGUID) Then
                img.ImageUrl = Consts.URLs.Images.Icons.x48.pdf
            ElseIf Not String.IsNullOrEmpty(extSchDefGUID) Then
                ' The sync icon marks a month whose PDF is not stored yet. The script swaps it for
                ' the loading icon and then the PDF icon.
                img.ImageUrl = Consts.URLs.Images.Icons.x48.sync_
            End If

            Dim divLabel As New HtmlGenericControl("div")
            dl.Controls.Add(divLabel)

            Dim lit As New Literal
            divLabel.Controls.Add(lit)
            ' Pads the month to two digits, e.g. month 3 gives "03/" followed by the year.
            lit.Text = String.Format("{0:00}/{1}", month, year)

        End Sub
    End Class

    ''' <summary>
    ''' Doubles backslashes and single quotes so a value can sit inside a quoted SQL literal, e.g.
    ''' a\b'c becomes a\\b''c. Nothing comes back unchanged.
    ''' </summary>
    Private Shared Function EscapeSqlValue(value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function

    Friend Shared Function GetHardCopies(schemeGUID As String, licenseLevelOfProduct As String) As List(Of LICENSE_CALCULATION_CALRANEX_PDF)
        ' LENGTH(PDF) reports each stored document's size without fetching its content.
        Dim cols As String = "GUID, LicenseLevelOfProduct, CalculationMonth, LENGTH(PDF) AS DataLength"
        Dim where As New ArrayList
        where.Add(String.Format("SchemeGUID='{0}'", EscapeSqlValue(schemeGUID)))
        where.Add(String.Format("LicenseLevelOfProduct='{0}'", EscapeSqlValue(licenseLevelOfProduct)))

        Dim dtHardCopies = SQL2.SELECT_FROM_TABLE(DBTables.license_calculation_calranex_pdf, cols, "", Nothing, where, 0)
        Return HelpersObnorelPublic.Data.DataTableToList(Of LICENSE_CALCULATION_CALRANEX_PDF)(dtHardCopies)
    End Function

    Friend Shared Function GetDistinctDates(schemeGUID As String, isLite As Boolean, licenseLevelOfProduct As String) As List(Of Date)
        ' Builds a first-of-month date from the year and month columns, e.g. year Y and month 7
        ' give 'Y-7-1'. DISTINCT then leaves one row per month.
        Dim cols As String = "DISTINCT(CONVERT(CONCAT(CreatedDateYear, '-', CreatedDateMonth, '-1'), DATE)) AS CalcDate"
        Dim where As New ArrayList
        If isLite Then
            where.Add("IsLite=1")
        ElseIf Not String.IsNullOrEmpty(licenseLevelOfProduct) Then
            where.Add(String.Format("LicenseLevelOfProduct='{0}'", EscapeSqlValue(licenseLevelOfProduct)))
        End If
        ' Keeps only months before the current one, so a request made mid-month lists up to the
        ' previous month.
        where.Add(String.Format("CreatedDate<'{0}'", HelpersObnorelPublic.Common.MySqlDate(New Date(Today.Year, Today.Month, 1), True)))
        where.Add(String.Format("SchemeGUID='{0}'", EscapeSqlValue(schemeGUID)))

        ' The ascending order on CalcDate is what DrawPDFIcon's year grouping relies on.
        Dim dtNinjaPollIncomingMonthDistinct = SQL2.SELECT_FROM_TABLE(DBTables.ninja_poll_incoming_month_distinct, cols, "CalcDate", SQL2.OrderBY.asc, where, 0)
        Dim retval As New List(Of Date)
        For Each row As DataRow In dtNinjaPollIncomingMonthDistinct.Rows
            ' Reads the CalcDate column by position and converts it with CDate.
            retval.Add(CDate(row(0)))
        Next
        Return retval
    End Function

End Class
