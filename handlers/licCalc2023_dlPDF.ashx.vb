' Two session-bound HTTP handlers serve stored license calculation data, and only to agents who
' pass the global super-admin check. The first handler finds an external scheme definition from
' the query string. It then picks the table that holds the PDF from the definition's flags and the
' requested year and month, and sends the bytes as a download named after the scheme. The second
' handler lists hardcopy rows for one customer and scheme pair as JSON, giving each row's GUID,
' year, month and PDF length. If the session, license or admin check fails, each handler ends the
' request without writing anything.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports AutoprovConsts
Imports AutoprovLibs
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports System.Web.SessionState
Public Class licCalc2023_dlPDF
    Implements System.Web.IHttpHandler, IRequiresSessionState

    ''' <summary>
    ''' Shared fields, so each table name is resolved once, when the class is first used, and then
    ''' reused by every request.
    ''' </summary>
    Private Class TableNames
        Friend Shared license_calculation_external_scheme_definitions As String = DB.GetTableName(dbTables.license_calculation_external_scheme_definitions)
        Friend Shared requestCalculationHardcopy As String = DB.GetTableName(dbTables.ninja_keys_request_license_calculation_hardcopy)
        Friend Shared license_calculation_calranex_pdf As String = DB.GetTableName(dbTables.license_calculation_calranex_pdf)
        Friend Shared license_calculation_pdf_temp As String = DB.GetTableName(dbTables.license_calculation_pdf_temp)
    End Class
    ''' <summary>
    ''' DataTableToList turns rows of the scheme definitions table into these objects.
    ''' </summary>
    Private Class license_calculation_external_scheme_definition
        Public Property GUID As String
        Public Property CustomerGUID As String
        Public Property CustomerDesc As String
        Public Property SchemeGUID As String
        Public Property SchemeDesc As String
        Public Property IsLite As Boolean
        Public Property LicenseLevelOfProduct As String
    End Class


    Sub ProcessRequest(ByVal context As HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim vars As SessionVars = HttpContext.Current.Session("SessionVariables")
        If vars Is Nothing OrElse vars.agent.GUID = "" Then Exit Sub
        Dim license As ServerLicense.Lic = Application.GetApplicationGlobalVariable("AppVarName_License")
        If license Is Nothing Then Exit Sub
        If Not HelpersAutoprov.Common.IsGlobalAldeVanSuperAdmin(license.customerGUID, vars.agent.AgentType) Then Exit Sub

        Dim req As HttpRequest = HttpContext.Current.Request
        Dim guid As String = req.QueryString("ext_sch_def_guid")

        Dim schemes As List(Of license_calculation_external_scheme_definition) = GetExternalSchemeDefinitions()
        ' A missing ext_sch_def_guid gives Nothing here, and an unmatched GUID makes Find return
        ' Nothing, so both end the request below.
        Dim definition As license_calculation_external_scheme_definition = schemes.Find(Function(x) x.GUID = guid)
        If definition Is Nothing Then Exit Sub


        Dim pdfGUID As String = req.QueryString("guid")
        If String.IsNullOrEmpty(pdfGUID) Then Exit Sub

        Dim y As Integer = 0
        Dim m As Integer = 0
        ' TryParse leaves the value at 0 when parsing fails, so a missing or non-numeric y or m
        ' ends the request on the next line.
        Int32.TryParse(req.QueryString("y"), y)
        Int32.TryParse(req.QueryString("m"), m)
        If y = 0 Or m = 0 Then Exit Sub

        ' The order sets precedence: hardcopy is the default, lite or product-level schemes switch
        ' to the calranex table, and the current year and month always use the temp table, even
        ' for a lite scheme.
        Dim tbl_name As String = TableNames.requestCalculationHardcopy
        If definition.IsLite Or Not String.IsNullOrEmpty(definition.LicenseLevelOfProduct) Then tbl_name = TableNames.license_calculation_calranex_pdf
        If y = Today.Year And m = Today.Month Then tbl_name = TableNames.license_calculation_pdf_temp

        ' The GUID is escaped before it goes into the literal WHERE text, so a quote inside it
        ' cannot end the string early.
        Dim pdf() As Byte = SQL2.SELECT_SCALAR_FROM_TABLE(tbl_name, "PDF", String.Format("GUID='{0}'", EscapeSql(pdfGUID)), GetType(Byte))
        If pdf Is Nothing Then Exit Sub
        If pdf.Length = 0 Then Exit Sub

        ' The year is padded to four digits and the month to two, so y=7 and m=3 give
        ' calculation_0007_03_ followed by the scheme description; a slash in that description
        ' becomes an underscore.
        Dim name As String = RemoveInvalidFileNameChars(String.Format("calculation_{0:0000}_{1:00}_{2}.pdf", y, m, definition.SchemeDesc))

        HTTP.ResponseBYTE(pdf, name, HTTP.ResponseType.Download, Nothing, False, True)
    End Sub

    ''' <summary>
    ''' Doubles backslashes and single quotes, so O'Brien becomes O''Brien; Nothing is returned
    ''' unchanged.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function

    Private Function RemoveInvalidFileNameChars(ByVal fileName As String) As String
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            fileName = fileName.Replace(c, "_")
        Next
        Return fileName
    End Function


    ''' <summary>
    ''' False makes ASP.NET create a new handler instance for each request.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Loads every definition, ordered by CustomerDesc; the caller does the GUID filtering in
    ''' memory.
    ''' </summary>
    Private Function GetExternalSchemeDefinitions() As List(Of license_calculation_external_scheme_definition)
        Dim tbl As DataTable = SQL2.SELECT_FROM_TABLE(TableNames.license_calculation_external_scheme_definitions, "*", "CustomerDesc", SQL2.OrderBY.Asc, "", 0)
        Return HelpersObnorelPublic.Data.DataTableToList(Of license_calculation_external_scheme_definition)(tbl)
    End Function

End Class

Public Class licenseCalcHardCopies
    Implements System.Web.IHttpHandler, IRequiresSessionState

    Sub ProcessRequest(ByVal context As HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim vars As SessionVars = HttpContext.Current.Session("SessionVariables")
        If vars Is Nothing OrElse vars.agent.GUID = "" Then Exit Sub
        Dim license As ServerLicense.Lic = Application.GetApplicationGlobalVariable("AppVarName_License")
        If license Is Nothing Then Exit Sub
        If Not HelpersAutoprov.Common.IsGlobalAldeVanSuperAdmin(license.customerGUID, vars.agent.AgentType) Then Exit Sub

        Dim req As HttpRequest = HttpContext.Current.Request
        Dim cid As String = req.QueryString("cid")
        Dim sid As String = req.QueryString("sid")

        Dim tbl As String = DB.GetTableName(dbTables.ninja_keys_request_license_calculation_hardcopy)

        ' When cid or sid is missing, EscapeSql returns Nothing, which String.Format writes as
        ' empty, so the filter compares against empty strings.
        Dim where As String = String.Format("CustomerGUID='{0}' AND SchemeGUID='{1}'", EscapeSql(cid), EscapeSql(sid))
        ' The database computes only the PDF length, so the PDF bytes are never sent in this
        ' listing.
        Dim cols As String = "GUID, YEAR(CalculationMonth) AS Year, Month(CalculationMonth) AS Month, LENGTH(PDF) AS DataLength"
        Dim tblData As DataTable = SQL2.SELECT_FROM_TABLE(tbl, cols, "", SQL2.OrderBY.None, where, 0)

        Dim ret = HelpersObnorelPublic.Data.DataTableToList(Of v2.Structures.DB.ninja_keys_request_license_calculation_hardcopy)(tblData)
        json.ResponseJSonObject(ret)

    End Sub

    Private Shared Function EscapeSql(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function

    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
