' Serves an HTTP request that builds a monthly license calculation PDF for one external scheme
' definition, stores it and answers with JSON that names the stored PDF. ProcessRequest checks the
' session and admin rights, loads the definition and then takes one of two paths. For lite or
' product-level definitions, it bills the distinct LICIDs seen in that month at a single tiered
' price. Otherwise MonthCalculation builds per-key rows from the previous month's stored
' calculation plus the request history. Both paths render WebControls tables to HTML through
' Rendering and set the shared PDF layout before calling PrintPDF. Current-month PDFs go to a temp
' table and are reused for the rest of the day; past-month PDFs go to a table for each path, and
' past general calculations are also saved so that the next month can build on them.
Imports AutoprovConsts
Imports AutoprovLibs.v2
Imports AutoprovLibs.v2.Structures
Imports HelpersAutoprov.Enums
Imports HelpersAutoprov.licCalc
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports Libraries
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls

Partial Class licCalc2023_genPDF
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Row shapes for the tables this handler reads and writes. Query results are turned into lists
    ''' of these classes by Data.DataTableToList.
    ''' </summary>
    Private Class DBGenerics
        ''' <summary>
        ''' One partner/profile pairing. ProcessRequest chooses the LICID path when IsLite is set or
        ''' LicenseLevelOfProduct is non-empty, and the per-key calculation path otherwise.
        ''' </summary>
        Friend Class license_calculation_external_scheme_definition
            Public Property GUID As String
            Public Property CustomerGUID As String
            Public Property CustomerDesc As String
            Public Property SchemeGUID As String
            Public Property SchemeDesc As String
            Public Property IsLite As Boolean
            Public Property LicenseLevelOfProduct As String
        End Class
        ''' <summary>
        ''' One stored license key. Its LicenseDate, DeletedDate and Billing values are copied into
        ''' each calculation row that MonthCalculation matches to it.
        ''' </summary>
        Friend Class LicenseKey
            Public Property InvoiceNumber As String
            Public Property CustomerNumber As String
            Public Property LicenseKey As String
            Public Property LicenseDate As Date
            Public Property DeletedDate As Date
            Public Property Billing As Boolean
        End Class
        ''' <summary>
        ''' One user request against a license key, such as an add, modify or remove. Quantity is
        ''' the license count the request carried, and CreatedDate places the request in a month for
        ''' GetHistory.
        ''' </summary>
        Friend Class History
            Public Property CustomerGUID As String
            Public Property SchemeGUID As String
            Public Property RequestType As ServiceRequestType
            Public Property InvoiceNumber As String
            Public Property CustomerNumber As String
            Public Property LicenseKey As String
            Public Property Quantity As Integer
            Public Property DateOfTermination As Date
            Public Property CreatedDate As Date
        End Class
        ''' <summary>
        ''' One billed line for a license key in a month. SaveCalculations writes every property of
        ''' this class as a column by reflection, so adding a property here also adds a column to
        ''' each saved row.
        ''' </summary>
        Friend Class Calculation
            Public Property InvoiceNumber As String
            Public Property CustomerNumber As String
            Public Property LicenseKey As String
            Public Property UnitPrice As Double
            Public Property Quantity As Integer
            Public Property CalculationDays As Integer
            Public Property CalculationMonth As Date
            Public Property LicenceDate As Date
            Public Property DeletedDate As Date
            Public Property Billing As Boolean
        End Class
        ''' <summary>
        ''' Archived PDF of a past month's per-key calculation, keyed by GUID and saved by
        ''' SaveHardCopy.
        ''' </summary>
        Friend Class REQUEST_CALCULATION_HARD_COPY
            Public Property GUID As String
            Public Property CustomerGUID As String
            Public Property SchemeGUID As String
            Public Property CalculationMonth As Date
            Public Property PDF As Byte()
        End Class
    End Class

    ''' <summary>
    ''' Physical table names, resolved through HelpersAutoprov.DB.GetTableName once, when the class
    ''' is first used.
    ''' </summary>
    Private Class DBTables
        Friend Shared ninja_keys_license_codes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        Friend Shared ninja_poll_incoming_month_distinct As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_incoming_month_distinct)
        Friend Shared license_calculation_external_scheme_definitions As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.license_calculation_external_scheme_definitions)
        Friend Shared license_calculation_pdf_temp As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.license_calculation_pdf_temp)
        Friend Shared license_calculation_calranex_pdf As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.license_calculation_calranex_pdf)

        Friend Shared ninja_keys_request_license_calculation As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_calculation)
        Friend Shared ninja_keys_request_license_history As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_history)
        Friend Shared ninja_keys_request_license_calculation_hardcopy As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_calculation_hardcopy)

    End Class

    ''' <summary>
    ''' Doubles backslashes and single quotes so that a value can sit inside a quoted string literal
    ''' in the hand-built WHERE clauses below. Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function SqlEscape(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Read-only queries. Each one returns every matching row converted into a DBGenerics list.
    ''' </summary>
    Private Class DBData
        ''' <summary>
        ''' Loads every definition, sorted by CustomerDesc. ProcessRequest then picks the requested
        ''' one in memory by GUID.
        ''' </summary>
        Friend Shared Function GetExternalSchemeDefinitions() As List(Of DBGenerics.license_calculation_external_scheme_definition)
            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(DBTables.license_calculation_external_scheme_definitions, "*", "CustomerDesc", SQL2.OrderBY.ASC, "", 0)
            Return Data.DataTableToList(Of DBGenerics.license_calculation_external_scheme_definition)(dt)
        End Function
        ''' <summary>
        ''' All keys of one customer and scheme, in no particular order. MonthCalculation searches
        ''' this list by key, invoice and customer number.
        ''' </summary>
        Friend Shared Function GetLicenseKeys(customerGUID As String, schemeGUID As String) As List(Of DBGenerics.LicenseKey)
            Dim arWhere As New ArrayList
            arWhere.Add(String.Format("CustomerGUID='{0}'", SqlEscape(customerGUID)))
            arWhere.Add(String.Format("SchemeGUID='{0}'", SqlEscape(schemeGUID)))
            Dim fields As String = "InvoiceNumber, CustomerNumber, LicenseKey, LicenseDate, DeletedDate, Billing"
            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(DBTables.ninja_keys_license_codes, fields, "", SQL2.OrderBY.NONE, arWhere, 0)
            Return Data.DataTableToList(Of DBGenerics.LicenseKey)(dt)
        End Function
        ''' <summary>
        ''' Request history of one customer and scheme whose CreatedDate falls inside the calendar
        ''' month of calcMonth, oldest first.
        ''' </summary>
        Friend Shared Function GetHistory(
                customerGUID As String, schemeGUID As String,
                calcMonth As Date
                ) As List(Of DBGenerics.History)

            ' The lower bound is calcMonth itself, so calcMonth is expected to be the first of a
            ' month at midnight, as ProcessRequest builds it.
            Dim cMonthFrom As String = Common.MySqlDate(calcMonth, True)
            ' The upper bound is the last second of the month. For calcMonth 1 March it is 1 March
            ' + 1 month − 1 second, which is 31 March 23:59:59, so BETWEEN covers the whole month
            ' inclusively.
            Dim cMonthTo As String = Common.MySqlDate(CDate(Common.MySqlDate(calcMonth.AddMonths(1).AddSeconds(-1), True)), True)

            Dim arWhere As New ArrayList
            arWhere.Add(String.Format("CustomerGUID='{0}'", SqlEscape(customerGUID)))
            arWhere.Add(String.Format("SchemeGUID='{0}'", SqlEscape(schemeGUID)))
            arWhere.Add(String.Format("CreatedDate BETWEEN '{0}' AND '{1}'", cMonthFrom, cMonthTo))

            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(DBTables.ninja_keys_request_license_history, "*", "CreatedDate", SQL2.OrderBY.ASC, arWhere, 0)

            Return Data.DataTableToList(Of DBGenerics.History)(dt)

        End Function
        ''' <summary>
        ''' Stored calculation rows of one customer and scheme for exactly one month.
        ''' MonthCalculation uses it on the month before, so month M can only build on month M−1 if
        ''' M−1 was saved by SaveCalculations.
        ''' </summary>
        Friend Shared Function GetCalculation(
                customerGUID As String, schemeGUID As String,
                calcMonth As Date
                ) As List(Of DBGenerics.Calculation)

            Dim arWhere As New ArrayList
            arWhere.Add(String.Format("CustomerGUID='{0}'", SqlEscape(customerGUID)))
            arWhere.Add(String.Format("SchemeGUID='{0}'", SqlEscape(schemeGUID)))
            ' The date is written without time, matching the CalculationMonth values that
            ' SaveCalculations stores from first-of-month dates.
            arWhere.Add(String.Format("CalculationMonth='{0}'", Common.MySqlDate(calcMonth, False)))
            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(
                                DBTables.ninja_keys_request_license_calculation,
                                arWhere,
                                ""
                                )
            Return Data.DataTableToList(Of DBGenerics.Calculation)(dt)
        End Function

    End Class

    ''' <summary>
    ''' Day-scoped store for current-month PDFs. ProcessRequest calls GetExistingThisMonthPDF_GUID
    ''' first and SavePDF only when nothing was found.
    ''' </summary>
    Private Class DBSaves_TempData

        ''' <summary>
        ''' Inserts the PDF under a new 32-character GUID and returns that GUID, or an empty string
        ''' if SaveRow reports failure; the empty string then goes out as pdf_guid.
        ''' </summary>
        Friend Shared Function SavePDF(
                pdf As Byte(),
                schemeGUID As String,
                isLite As Boolean,
                licenseLevelOfProduct As String
                ) As String

            Dim pdfGUID As String = Common.NewGUID(32)
            Dim fvs As New List(Of SQL2.FieldValue)
            fvs.Add(New SQL2.FieldValue("PDF", pdf))
            fvs.Add(New SQL2.FieldValue("SchemeGUID", schemeGUID))
            ' Stored as 1 or 0 because the lookup compares IsLite with a numeric literal.
            fvs.Add(New SQL2.FieldValue("IsLite", IIf(isLite, 1, 0)))
            fvs.Add(New SQL2.FieldValue("LicenseLevelOfProduct", licenseLevelOfProduct))
            ' CreatedDate is the day only, so GetExistingThisMonthPDF_GUID can match it by
            ' equality.
            fvs.Add(New SQL2.FieldValue("CreatedDate", Common.MySqlDate(Today, False)))
            ' RoboTimeStamp holds the full time of the save, while CreatedDate keeps only the day.
            fvs.Add(New SQL2.FieldValue("RoboTimeStamp", Common.MySqlNow))

            Dim saved As Boolean = SQL2.SaveRow(DBTables.license_calculation_pdf_temp, fvs, "GUID", pdfGUID, False)

            If saved Then Return pdfGUID
            Return String.Empty

        End Function
        ''' <summary>
        ''' Finds a temp PDF already made today for the same scheme, lite flag and product level. It
        ''' returns the GUID of a match, and otherwise whatever SELECT_SCALAR_FROM_TABLE returns
        ''' when no row matches; ProcessRequest regenerates whenever that value is null or empty.
        ''' </summary>
        Friend Shared Function GetExistingThisMonthPDF_GUID(schemeGUID As String, isLite As Boolean, licenseLevelOfProduct As String) As String

            Dim arWhere As New ArrayList
            With arWhere
                .Add(String.Format("SchemeGUID='{0}'", SqlEscape(schemeGUID)))
                .Add(String.Format("IsLite={0}", IIf(isLite, 1, 0)))
                .Add(String.Format("LicenseLevelOfProduct='{0}'", SqlEscape(licenseLevelOfProduct)))
                ' Matching on today's date limits reuse to the day it was made, so the current
                ' month is recomputed at most once per day for each combination.
                .Add(String.Format("CreatedDate='{0}'", Common.MySqlDate(Today, False)))
            End With

            Dim strWhere As String = Common.ArrayToString(arWhere, " AND ")
            Return SQL2.SELECT_SCALAR_FROM_TABLE(DBTables.license_calculation_pdf_temp, "GUID", strWhere, GetType(String))

        End Function

    End Class

    ''' <summary>
    ''' Persistence and PDF building for the per-key calculation path.
    ''' </summary>
    Private Class DBSaves_GeneralCalculation

        ''' <summary>
        ''' Writes one row per calculation through a single SaveMultiRows call into the calculation
        ''' table keyed on GUID. ProcessRequest calls this only for past months, so an open month
        ''' never becomes the basis for the next month.
        ''' </summary>
        Friend Shared Sub SaveCalculations(customerGUID As String, schemeGUID As String, calculations As List(Of DBGenerics.Calculation))

            Dim lst As New List(Of List(Of SQL2.FieldValue))
            For Each calc As DBGenerics.Calculation In calculations
                Dim fvs As New List(Of SQL2.FieldValue)
                ' The owning customer and scheme are added first because Calculation itself has no
                ' such properties, and GetCalculation filters on them.
                fvs.Add(New SQL2.FieldValue("customerGUID", customerGUID))
                fvs.Add(New SQL2.FieldValue("schemeGUID", schemeGUID))
                ' Every public property of Calculation becomes a field named after it, so property
                ' names must match the table's column names.
                For Each p As System.Reflection.PropertyInfo In GetType(DBGenerics.Calculation).GetProperties
                    fvs.Add(New SQL2.FieldValue(p.Name, p.GetValue(calc)))
                Next
                lst.Add(fvs)
            Next
            SQL2.SaveMultiRows(DBTables.ninja_keys_request_license_calculation, lst, "GUID", GetType(String), True, 0)

        End Sub
        ''' <summary>
        ''' Saves the whole hard-copy object as one row under its own GUID and returns SaveRow's
        ''' success flag.
        ''' </summary>
        Friend Shared Function SaveHardCopy(customerGUID As String, schemeGUID As String, hardCopy As DBGenerics.REQUEST_CALCULATION_HARD_COPY) As Boolean

            Return SQL2.SaveRow(Of DBGenerics.REQUEST_CALCULATION_HARD_COPY)(DBTables.ninja_keys_request_license_calculation_hardcopy, hardCopy, "GUID", hardCopy.GUID, True)

        End Function

        ''' <summary>
        ''' Renders the header and the calculation table of one month into a PDF.
        ''' </summary>
        Friend Shared Function GeneratePDF(
                ExternalSchemeDefinition As DBGenerics.license_calculation_external_scheme_definition,
                calMonth As Date,
                calculations As List(Of DBGenerics.Calculation)
                ) As Byte()

            ' Counts rows whose CalculationMonth equals calMonth. MonthCalculation stamps every
            ' row with the month it was run for, so this is normally the row count. Example: rows
            ' with quantities 3, 5 and 2 give 3 keys and 10 licenses.
            Dim sumLicenseKeys As Integer = calculations.FindAll(Function(x) x.CalculationMonth = calMonth).Count
            Dim sumLicenses As Integer = calculations.FindAll(Function(x) x.CalculationMonth = calMonth).Sum(Function(x) x.Quantity)

            '---------------
            ' create PDF  
            '---------------
            PDF.Layout.CSS.Content = Rendering.WriteCSS
            ' The PDF layout is shared static state. Every property is assigned here, and
            ' GeneratePDF for LICIDs assigns the same ones, so settings left over from a previous
            ' run are overwritten before PrintPDF reads them.
            PDF.Layout.Header.Show = True
            PDF.Layout.Header.ShowOnEveryPage = False
            PDF.Layout.Header.Height = 24
            PDF.Layout.Header.Content = HTML.RenderControl(Rendering.WriteDocumentHeader(calMonth, ExternalSchemeDefinition.CustomerDesc, ExternalSchemeDefinition.CustomerGUID, ExternalSchemeDefinition.SchemeDesc, ExternalSchemeDefinition.SchemeGUID, sumLicenseKeys, sumLicenses))
            PDF.Layout.Footer.Show = False
            ' Asks the PDF component for a blank page that lets double-sided printing line up.
            PDF.Layout.Content.AddBlankPageForDuplex = True
            PDF.Layout.Content.Content = HTML.RenderControl(Rendering.WriteCalculation(calculations, calMonth))
            Return PDF.PrintPDF

        End Function

    End Class

    ''' <summary>
    ''' Builds the WebControls tables and the style sheet that go into the PDF. The class names in
    ''' WriteCSS are the ones the tables refer to.
    ''' </summary>
    Private Class Rendering

        ''' <summary>
        ''' Style sheet shared by both PDF kinds. The comment class wraps the GUIDs in the header in
        ''' square brackets, and red marks the total and the cancellation columns.
        ''' </summary>
        Friend Shared Function WriteCSS() As String

            Dim sb As New System.Text.StringBuilder

            sb.Append(" table          { width:100%; border-collapse:collapse; }")
            sb.Append(" .docheader     { font-size:10pt; font-family:'consolas'; color:gray; }")
            sb.Append(" .docheader td  { padding-right:10pt; }")
            sb.Append(" .docheadervalue { font-weight:bold; color:black; }")
            sb.Append(" .comment       { font-style:italic; font-size:66%; }")
            sb.Append(" .comment:before { content:""[""; }")
            sb.Append(" .comment:after { content:']'; }")
            sb.Append(" .result        { font-size:8pt; font-family:'consolas'; }")
            sb.Append(" .result td     { padding:3pt 6pt; }")
            sb.Append(" .nodata        { font-weight:bold; font-size:125%; color:gray; font-style:italic; }")
            sb.Append(" .overheader    { font-weight:bold; font-size:150%; border-bottom:solid 1px gray; padding-top:6pt; padding-bottom:6pt; }")
            sb.Append(" .header        { font-weight:bold; font-size:125%; border-bottom:solid 1px gray; padding-top:6pt; padding-bottom:6pt; }")
            sb.Append(" .right         { text-align:right; }")
            sb.Append(" .red           { color:red; }")

            Return sb.ToString

        End Function

        ''' <summary>
        ''' Appends one cell. It starts a new row when asked or when the table is still empty, and
        ''' otherwise adds the cell to the last row, so cells must be added row by row, left to
        ''' right.
        ''' </summary>
        Friend Shared Sub AddTD(tbl As Table, newRow As Boolean, text As String, Optional cssClass As String = "", Optional colspan As Integer = 1)
            Dim tr As TableRow
            If tbl.Rows.Count = 0 Or newRow Then
                tr = New TableRow
                tbl.Rows.Add(tr)
            Else
                tr = tbl.Rows(tbl.Rows.Count - 1)
            End If
            Dim td As New TableCell
            tr.Cells.Add(td)
            td.ColumnSpan = colspan
            td.Attributes.Add("class", cssClass)
            ' TableCell.Text is written out without HTML encoding, which is why labels can carry
            ' entities such as &nbsp;.
            td.Text = text
        End Sub

        ''' <summary>
        ''' Five-column header block: the month, partner and profile with their GUIDs, and the two
        ''' sums. Empty cells pad each row to five columns so that all rows line up.
        ''' </summary>
        Friend Shared Function WriteDocumentHeader(
                calculationDate As Date,
                customerItemText As String,
                customerItemValue As String,
                schemeItemText As String,
                schemeItemValue As String,
                sumLicenseKeys As Integer,
                sumLicenses As Integer
                ) As Table

            Dim tbl As New Table
            tbl.CssClass = "docheader"

            AddTD(tbl, True, "Calculation&nbsp;for:")
            ' The "y" pattern prints year and month only. The printing date in the fifth column
            ' uses the server culture's short date.
            AddTD(tbl, False, calculationDate.ToString("y"), "docheadervalue")
            AddTD(tbl, False, "")
            AddTD(tbl, False, "")
            AddTD(tbl, False, Today.ToString("d"))

            AddTD(tbl, True, "Partner:")
            AddTD(tbl, False, customerItemText, "docheadervalue")
            AddTD(tbl, False, customerItemValue, "comment")
            AddTD(tbl, False, "")
            AddTD(tbl, False, "")

            AddTD(tbl, True, "Profile:")
            AddTD(tbl, False, schemeItemText, "docheadervalue")
            AddTD(tbl, False, schemeItemValue, "comment")
            AddTD(tbl, False, "")
            AddTD(tbl, False, "")


            AddTD(tbl, True, "Sum License Keys:")
            ' The Integer sums are passed to a String parameter and are converted to text
            ' implicitly.
            AddTD(tbl, False, sumLicenseKeys, "docheadervalue")
            AddTD(tbl, False, "")
            AddTD(tbl, False, "")
            AddTD(tbl, False, "")

            AddTD(tbl, True, "Sum Licenses:")
            AddTD(tbl, False, sumLicenses, "docheadervalue")
            AddTD(tbl, False, "")
            AddTD(tbl, False, "")
            AddTD(tbl, False, "")

            Return tbl

        End Function

        ''' <summary>
        ''' Per-key result table. It has a total row, ten column headers and one row per
        ''' calculation, and the grand total is written back into the first row once all rows have
        ''' been summed.
        ''' </summary>
        Friend Shared Function WriteCalculation(
                calculations As List(Of DBGenerics.Calculation),
                calcMonth As Date
                ) As Table

            Dim tbl As New Table
            tbl.CssClass = "result"

            ' With no rows, the table holds only a notice, and the total row is never created.
            If (calculations Is Nothing) OrElse (calculations.Count = 0) Then
                AddTD(tbl, True, "No data to display", "nodata")
                Return tbl
            End If

            ' Column spans of 7 and 3 add up to the ten data columns. The second cell is left
            ' empty here and filled at the end.
            AddTD(tbl, True, "Total amount for this month", "overheader", 7)
            AddTD(tbl, False, "", "overheader right red", 3)

            AddTD(tbl, True, "INV", "header")
            AddTD(tbl, False, "Cx", "header")
            AddTD(tbl, False, "Lic", "header")
            AddTD(tbl, False, "QTY", "header right")
            AddTD(tbl, False, "PPU", "header right")
            AddTD(tbl, False, "Lic Date", "header right")
            AddTD(tbl, False, "Canceled", "header right red")
            AddTD(tbl, False, "Billing until", "header right red")
            AddTD(tbl, False, "Days", "header right")
            AddTD(tbl, False, "Total", "header right")

            Dim SumTotal As Double = 0

            For Each calc As DBGenerics.Calculation In calculations

                Dim total As Double = 0
                ' Prices are prorated over a 30-day month. For example, 5 licenses for 16 days at
                ' 2.00 give 5 × 16 × 2.00 / 30 ≈ 5.333. Rows that are not billed add 0 to the
                ' total.
                If calc.Billing Then total = ((calc.Quantity * calc.CalculationDays) * calc.UnitPrice) / 30

                SumTotal += total

                Dim d As Date = calc.DeletedDate

                Dim creditFromStr As String = ""
                Dim creditUntilStr As String = ""
                If Not calc.Billing Then
                    creditUntilStr = "not billed"
                ElseIf d.Year > 1899 Then
                    Dim creditFrom As New Date(calc.DeletedDate.Year, calc.DeletedDate.Month, 1)
                    ' Cancellation details appear from the month of the deletion onwards. For a
                    ' deletion on 10 March, creditFrom is 1 March and "billing until" is 1 March +
                    ' 2 months − 1 day, which is 30 April. The amount of the row is not changed by
                    ' this.
                    If calcMonth >= creditFrom Then
                        creditFromStr = Format(calc.DeletedDate, "dd.MM.yyyy")
                        creditUntilStr = Format(creditFrom.AddMonths(2).AddDays(-1), "dd.MM.yyyy")
                    End If
                End If

                AddTD(tbl, True, calc.InvoiceNumber)
                AddTD(tbl, False, calc.CustomerNumber)
                AddTD(tbl, False, calc.LicenseKey)
                ' Quantity and days are zero-padded to at least two digits; amounts use the
                ' culture's currency format with three decimals.
                AddTD(tbl, False, Format(calc.Quantity, "00"), "right")
                AddTD(tbl, False, FormatCurrency(calc.UnitPrice, 3), "right")
                AddTD(tbl, False, Format(calc.LicenceDate, "dd.MM.yyyy"), "right")
                AddTD(tbl, False, creditFromStr, "right red")
                AddTD(tbl, False, creditUntilStr, "right red")
                AddTD(tbl, False, Format(calc.CalculationDays, "00"), "right")
                AddTD(tbl, False, FormatCurrency(total, 3), "right")

            Next

            ' Row 0 is the total row, and cell 1 is its empty red cell from above.
            tbl.Rows(0).Cells(1).Text = FormatCurrency(SumTotal, 3)

            Return tbl

        End Function
        ''' <summary>
        ''' LICID result table. Each LICID is charged the same unitPrice, so the total is the count
        ''' times the price, and parts of each ID are masked before it is shown.
        ''' </summary>
        Friend Shared Function WriteLICIDs(LICIDs As List(Of String),
                calcMonth As Date, unitPrice As Double
                ) As Table

            Dim tbl As New Table
            tbl.CssClass = "result"

            If (LICIDs Is Nothing) OrElse (LICIDs.Count = 0) Then
                AddTD(tbl, True, "No data to display", "nodata")
                Return tbl
            End If

            ' Two columns only, so no column span is needed. Cell 1 of this row receives the sum
            ' after the loop.
            AddTD(tbl, True, "Total amount for this month", "overheader")
            AddTD(tbl, False, "", "overheader right red")

            AddTD(tbl, True, "LICID", "header")
            AddTD(tbl, False, "PPU", "header right")

            Dim sumTotal As Double = 0
            For Each LICID As String In LICIDs

                sumTotal += unitPrice

                'do not display "000000000000000000000000000000000" part of LICID at the end
                LICID = LICID.TrimEnd("00000000000000000000000000000000".ToCharArray)

                Dim arLicidParts() As String = Split(LICID, "-")
                For i As Integer = 0 To arLicidParts.Length - 1
                    ' Segments 1 and 4 are replaced by as many x characters as they have. Segment
                    ' 5 keeps only what follows its first eight characters, and is left as is when
                    ' it has eight or fewer. Example: AB-CDE-F-G-HIJ-0123456789 becomes
                    ' AB-xxx-F-G-xxx-xxxxxxxx89.
                    If i = 1 Or i = 4 Then
                        Dim masked As String = New System.Text.StringBuilder().Append("x"c, arLicidParts(i).Length).ToString
                        arLicidParts(i) = masked
                    ElseIf i = 5 Then
                        If arLicidParts(i).Length > 8 Then
                            Dim masked As String = New System.Text.StringBuilder().Append("x"c, 8).ToString & arLicidParts(i).Substring(8)
                            arLicidParts(i) = masked
                        End If
                    End If
                Next

                AddTD(tbl, True, String.Join("-", arLicidParts))
                AddTD(tbl, False, FormatCurrency(unitPrice, 3), "right")

            Next

            ' Writes the sum into the total row that was left empty at the start.
            tbl.Rows(0).Cells(1).Text = FormatCurrency(sumTotal, 3)

            Return tbl

        End Function

    End Class

    ''' <summary>
    ''' Tiered unit price. The pricing list is walked in order, and the price of the last tier whose
    ''' LowerQuantityLimit the quantity reaches is kept, stopping at the first tier it does not
    ''' reach; the list must therefore be sorted by ascending limit. With limits 0, 10 and 50, a
    ''' quantity of 25 gets the price of the 10 tier. An empty list, or a first limit above the
    ''' quantity, returns the initial value.
    ''' </summary>
    Private Function GetUnitPrice(quantity As Integer, thisMonthPricing As System.Collections.Generic.List(Of LicensePricing)) As Double
        Dim LastPrice As Double = 999999999.99
        For Each lp As LicensePricing In thisMonthPricing
            If quantity >= lp.LowerQuantityLimit Then
                LastPrice = lp.UnitPrice
            Else
                Exit For
            End If
        Next
        Return LastPrice
    End Function

    ''' <summary>
    ''' Builds the rows of calcMonth for one customer and scheme. Keys billed last month are carried
    ''' forward for a full 30 days, and keys added during the month are charged from their creation
    ''' day. Both parts look up the stored key to copy its dates and billing flag.
    ''' </summary>
    Private Function MonthCalculation(
            customerGUID As String, schemeGUID As String,
            calcMonth As Date,
            thisMonthPricing As List(Of LicensePricing),
            LicenseKeys As List(Of DBGenerics.LicenseKey)
            ) As List(Of DBGenerics.Calculation)

        Dim calculations As New List(Of DBGenerics.Calculation)

        ' Three history windows are loaded: this month for new keys, the previous month for
        ' modifications and removals, and two months back for older modifications.
        Dim lastMonth As List(Of DBGenerics.Calculation) = DBData.GetCalculation(customerGUID, schemeGUID, calcMonth.AddMonths(-1))
        Dim currentM As List(Of DBGenerics.History) = DBData.GetHistory(customerGUID, schemeGUID, calcMonth)
        Dim decreaseM_1 As List(Of DBGenerics.History) = DBData.GetHistory(customerGUID, schemeGUID, calcMonth.AddMonths(-1))
        Dim newM_2 As List(Of DBGenerics.History) = DBData.GetHistory(customerGUID, schemeGUID, calcMonth.AddMonths(-2))

        '1) accounting of all licences from last month's calculation
        For Each dbg As DBGenerics.Calculation In lastMonth

            Dim licKey As DBGenerics.LicenseKey
            ' 31.12.1899 stands for "no date" when the key is not found. WriteCalculation treats
            ' any year up to 1899 as no deletion.
            Dim delDate As New Date(1899, 12, 31)
            Dim licDate As New Date(1899, 12, 31)
            Dim billing As Boolean = True

            '1) check if this license was changed two months ago (user action)
            Dim newM As DBGenerics.History = newM_2.Find(Function(x) (x.CustomerGUID = customerGUID) And (x.SchemeGUID = schemeGUID) And (x.LicenseKey = dbg.LicenseKey) And (x.RequestType = ServiceRequestType.Licence_modify))

            '2) first evidence for a increasing or decreasing
            '   check if user modified the number of licenses in the last month (user action)
            Dim modM_1 As DBGenerics.History = decreaseM_1.Find(Function(x) (x.CustomerGUID = customerGUID) And (x.SchemeGUID = schemeGUID) And (x.LicenseKey = dbg.LicenseKey) And (x.RequestType = ServiceRequestType.Licence_modify))

            '3) check if user deleted license last month (user action)
            Dim delM As DBGenerics.History = decreaseM_1.Find(Function(x) (x.CustomerGUID = customerGUID) And (x.SchemeGUID = schemeGUID) And (x.LicenseKey = dbg.LicenseKey) And (x.RequestType = ServiceRequestType.Licence_remove))

            '4) get license info from database to check payment obligation
            licKey = LicenseKeys.Find(Function(x) (x.LicenseKey = dbg.LicenseKey) And (x.InvoiceNumber = dbg.InvoiceNumber) And (x.CustomerNumber = dbg.CustomerNumber))
            If licKey Is Nothing Then licKey = LicenseKeys.Find(Function(x) (x.LicenseKey = dbg.LicenseKey))

            'set conditions for no-billing until
            If Not licKey Is Nothing Then
                licDate = licKey.LicenseDate
                delDate = licKey.DeletedDate
                billing = licKey.Billing
            End If

            ' Each row is priced by its own quantity, not by the customer's total.
            Dim unitPrice As Double = GetUnitPrice(dbg.Quantity, thisMonthPricing)

            ' A key that was modified two months ago gets no carried-over row for this month.
            If Not newM Is Nothing Then

            ElseIf Not modM_1 Is Nothing Then
                calculations.Add(New DBGenerics.Calculation() With {
                        .InvoiceNumber = dbg.InvoiceNumber,
                        .CustomerNumber = dbg.CustomerNumber,
                        .LicenseKey = dbg.LicenseKey,
                        .UnitPrice = unitPrice,
                        .Quantity = dbg.Quantity,
                        .CalculationDays = 30,
                        .CalculationMonth = calcMonth,
                        .LicenceDate = licDate,
                        .DeletedDate = delDate,
                        .Billing = billing
                    })
            ElseIf Not delM Is Nothing Then
                ' After a removal last month, the quantity of the removal request is used instead
                ' of last month's quantity, for a full 30 days.
                calculations.Add(New DBGenerics.Calculation() With {
                        .InvoiceNumber = dbg.InvoiceNumber,
                        .CustomerNumber = dbg.CustomerNumber,
                        .LicenseKey = dbg.LicenseKey,
                        .UnitPrice = unitPrice,
                        .Quantity = delM.Quantity,
                        .CalculationDays = 30,
                        .CalculationMonth = calcMonth,
                        .LicenceDate = licDate,
                        .DeletedDate = delDate,
                        .Billing = billing
                    })
            Else
                calculations.Add(New DBGenerics.Calculation() With {
                        .InvoiceNumber = dbg.InvoiceNumber,
                        .CustomerNumber = dbg.CustomerNumber,
                        .LicenseKey = dbg.LicenseKey,
                        .UnitPrice = unitPrice,
                        .Quantity = dbg.Quantity,
                        .CalculationDays = 30,
                        .CalculationMonth = calcMonth,
                        .LicenceDate = licDate,
                        .DeletedDate = delDate,
                        .Billing = billing
                    })
            End If

        Next

        '2) account for all licences newly added within the calculation month
        For Each newLic As DBGenerics.History In currentM

            Dim licKey As DBGenerics.LicenseKey
            Dim delDate As New Date(1899, 12, 31)
            ' The request date is the fallback licence date, and it is replaced by the stored
            ' LicenseDate when the key is found.
            Dim licDate As Date = newLic.CreatedDate
            Dim billing As Boolean = True

            licKey = LicenseKeys.Find(Function(x) (x.LicenseKey = newLic.LicenseKey) And (x.InvoiceNumber = newLic.InvoiceNumber) And (x.CustomerNumber = newLic.CustomerNumber))
            If licKey Is Nothing Then licKey = LicenseKeys.Find(Function(x) (x.LicenseKey = newLic.LicenseKey))

            If Not licKey Is Nothing Then
                licDate = licKey.LicenseDate
                delDate = licKey.DeletedDate
                billing = licKey.Billing
            End If

            Dim unitPrice As Double = GetUnitPrice(newLic.Quantity, thisMonthPricing)

            If newLic.RequestType = ServiceRequestType.Licence_add Then

                ' shorten the calculation days in the month if created during the month
                Dim d As Date = newLic.CreatedDate
                ' Days from the creation day to the end of the month, both inclusive, capped at
                ' 30. Created 15 April: 30 − 15 + 1 = 16 days. Created 1 January: 31, capped to
                ' 30, which is the same as a full month.
                Dim calcDays As Integer = DateTime.DaysInMonth(d.Year, d.Month) - d.Day + 1
                calcDays = Math.Min(calcDays, 30)

                calculations.Add(New DBGenerics.Calculation() With {
                    .InvoiceNumber = newLic.InvoiceNumber,
                    .CustomerNumber = newLic.CustomerNumber,
                    .LicenseKey = newLic.LicenseKey,
                    .UnitPrice = unitPrice,
                    .Quantity = newLic.Quantity,
                    .CalculationDays = calcDays,
                    .CalculationMonth = calcMonth,
                    .LicenceDate = licDate,
                    .DeletedDate = delDate,
                    .Billing = billing
                })
            End If
        Next

        Return calculations
    End Function

    ''' <summary>
    ''' LICID-path PDF. Both header sums show the number of distinct LICIDs, and the table charges
    ''' each one unitPrice.
    ''' </summary>
    Private Function GeneratePDF(
            calcMonth As Date,
            LICIDs As List(Of String),
            customerValue As String,
            customerText As String,
            schemeValue As String,
            schemeText As String,
            unitPrice As Double
            ) As Byte()

        PDF.Layout.CSS.Content = Rendering.WriteCSS
        PDF.Layout.Header.Show = True
        PDF.Layout.Header.ShowOnEveryPage = False
        PDF.Layout.Header.Height = 24
        PDF.Layout.Header.Content = HTML.RenderControl(Rendering.WriteDocumentHeader(calcMonth, customerText, customerValue, schemeText, schemeValue, LICIDs.Count, LICIDs.Count))
        PDF.Layout.Footer.Show = False
        PDF.Layout.Content.AddBlankPageForDuplex = True
        PDF.Layout.Content.Content = HTML.RenderControl(Rendering.WriteLICIDs(LICIDs, calcMonth, unitPrice))
        Return PDF.PrintPDF

    End Function

    ''' <summary>
    ''' Archives a past-month LICID PDF under a new 32-character GUID. It returns that GUID, or an
    ''' empty string when SaveRow fails.
    ''' </summary>
    Private Function SavePDF(schemeGUID As String, licenseLevelOfProduct As String, calcMonth As Date, pdf As Byte()) As String

        Dim pdfGUID As String = Common.NewGUID(32)
        Dim fvs As New List(Of SQL2.FieldValue)
        fvs.Add(New SQL2.FieldValue("SchemeGUID", schemeGUID))
        fvs.Add(New SQL2.FieldValue("LicenseLevelOfProduct", licenseLevelOfProduct))
        fvs.Add(New SQL2.FieldValue("CalculationMonth", calcMonth))
        fvs.Add(New SQL2.FieldValue("PDF", pdf))

        If SQL2.SaveRow(DBTables.license_calculation_calranex_pdf, fvs, "GUID", pdfGUID, False) Then Return pdfGUID
        Return String.Empty

    End Function

    ''' <summary>
    ''' Distinct LICIDs reported for the scheme in the year and month of calcMonth, sorted
    ''' ascending. Lite definitions are filtered on IsLite and ignore the product level; other
    ''' definitions are filtered on LicenseLevelOfProduct.
    ''' </summary>
    Private Function GetMonthDistinctLICIDs(schemeGUID As String, calcMonth As Date, licenseLevelOfProduct As String, isLite As Boolean) As List(Of String)

        Dim sb As New System.Text.StringBuilder
        With sb
            .Append("SELECT DISTINCT(LICID) AS LICID")
            .AppendFormat(" FROM {0}", DBTables.ninja_poll_incoming_month_distinct)
            .AppendFormat(" WHERE SchemeGUID='{0}'", SqlEscape(schemeGUID))
            .AppendFormat(" AND CreatedDateYear={0}", calcMonth.Year)
            .AppendFormat(" AND CreatedDateMonth={0}", calcMonth.Month)
            If isLite Then
                .Append("   AND IsLite=1")
            Else
                .AppendFormat(" AND LicenseLevelOfProduct='{0}'", SqlEscape(licenseLevelOfProduct))
            End If
            .Append(" ORDER BY LICID ASC;")
        End With

        ' The query text is built by hand here rather than through SELECT_FROM_TABLE, and each
        ' value in the resulting list is cast to String.
        Dim arLICIDs As ArrayList = SQL2.GetArrayList(sb)
        Return arLICIDs.Cast(Of String).ToList

    End Function

    ''' <summary>
    ''' Generates the PDF of the month that form_data (JSON of incoming_data) names, stores it and
    ''' answers JSON of outgoing_data. The current month goes to the temp table, once a day.
    ''' </summary>
    Public Sub ProcessRequest(context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        ' Requests without a session agent, a loaded server license or global super-admin rights
        ' end here without writing any response.
        Dim vars As SessionVars = context.Session("SessionVariables")
        If vars Is Nothing OrElse vars.agent.GUID = "" Then Exit Sub
        Dim license As AutoprovLibs.ServerLicense.Lic = HelpersAutoprov.Application.GetApplicationGlobalVariable("AppVarName_License")
        If license Is Nothing Then Exit Sub
        If Not HelpersAutoprov.Common.IsGlobalAldeVanSuperAdmin(license.customerGUID, vars.agent.AgentType) Then Exit Sub

        ' form_data carries the JSON of incoming_data in the query string.
        Dim inData As incoming_data = New System.Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of incoming_data)(context.Request.QueryString("form_data"))
        Dim def As DBGenerics.license_calculation_external_scheme_definition = DBData.GetExternalSchemeDefinitions().Find(Function(x) x.GUID = inData.ext_sch_def_guid)
        ' An unknown definition GUID also ends the request with no response.
        If def Is Nothing Then Exit Sub
        ' Always the first of the month, which the month-range and equality queries rely on. A
        ' year or month outside the valid range makes the Date constructor throw.
        Dim calcMonth As New Date(inData.year, inData.month, 1)
        Dim isCurrentMonth As Boolean = calcMonth = New Date(Today.Year, Today.Month, 1)
        Dim isCalranex As Boolean = def.IsLite Or Not String.IsNullOrEmpty(def.LicenseLevelOfProduct)

        Dim pdfGUID As String = String.Empty
        ' Only the current month is cached. A past month is regenerated and stored again on every
        ' request.
        If isCurrentMonth Then pdfGUID = DBSaves_TempData.GetExistingThisMonthPDF_GUID(def.SchemeGUID, def.IsLite, def.LicenseLevelOfProduct)
        If String.IsNullOrEmpty(pdfGUID) Then
            ' Pricing is fetched for the month being calculated, not for today.
            Dim pricing As List(Of LicensePricing) = LicensePricing.GetPricing(calcMonth)
            Dim pdfData As Byte()
            If isCalranex Then
                Dim LICIDs As List(Of String) = GetMonthDistinctLICIDs(def.SchemeGUID, calcMonth, def.LicenseLevelOfProduct, def.IsLite)
                ' The tier is chosen by the number of distinct LICIDs, and that single price
                ' applies to each of them.
                pdfData = GeneratePDF(calcMonth, LICIDs, def.CustomerGUID, def.CustomerDesc, def.SchemeGUID, def.SchemeDesc, GetUnitPrice(LICIDs.Count, pricing))
            Else
                Dim calculations As List(Of DBGenerics.Calculation) = MonthCalculation(def.CustomerGUID, def.SchemeGUID, calcMonth, pricing, DBData.GetLicenseKeys(def.CustomerGUID, def.SchemeGUID))
                pdfData = DBSaves_GeneralCalculation.GeneratePDF(def, calcMonth, calculations)
                ' Past-month calculations are saved because MonthCalculation for the following
                ' month reads them back as its "last month".
                If Not isCurrentMonth Then DBSaves_GeneralCalculation.SaveCalculations(def.CustomerGUID, def.SchemeGUID, calculations)
            End If

            If isCurrentMonth Then
                pdfGUID = DBSaves_TempData.SavePDF(pdfData, def.SchemeGUID, def.IsLite, def.LicenseLevelOfProduct)
            ElseIf isCalranex Then
                pdfGUID = SavePDF(def.SchemeGUID, def.LicenseLevelOfProduct, calcMonth, pdfData)
            Else
                ' The GUID is created here, so that it can be both the hard copy's key and the
                ' value returned. It is returned whatever SaveHardCopy reports.
                pdfGUID = Common.NewGUID(32)
                DBSaves_GeneralCalculation.SaveHardCopy(def.CustomerGUID, def.SchemeGUID, New DBGenerics.REQUEST_CALCULATION_HARD_COPY With {
                    .GUID = pdfGUID, .CustomerGUID = def.CustomerGUID, .SchemeGUID = def.SchemeGUID, .CalculationMonth = calcMonth, .PDF = pdfData})
            End If
        End If

        ' Echoes the definition and the month so that the caller can pair the answer with its
        ' request. pdf_guid is empty when a save reported failure.
        json.ResponseJSonObject(New outgoing_data With {.pdf_guid = pdfGUID, .ext_sch_def_guid = def.GUID, .year = calcMonth.Year, .month = calcMonth.Month})
    End Sub

    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' A new handler instance is created for each request.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Query-string payload. The month is 1 to 12 and, together with year, selects the first day of
    ''' the month to calculate.
    ''' </summary>
    Public Class incoming_data
        Public Property ext_sch_def_guid As String
        Public Property year As Integer
        Public Property month As Integer
    End Class

    ''' <summary>
    ''' JSON answer naming the stored PDF row, plus the request's definition and month.
    ''' </summary>
    Public Class outgoing_data
        Public Property pdf_guid As String
        Public Property ext_sch_def_guid As String
        Public Property year As Integer
        Public Property month As Integer
    End Class

End Class
