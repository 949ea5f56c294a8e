Namespace AutoprovConsts

    ''' <summary>
    ''' The site's tables. Each member's name is its table's name (see HelpersAutoprov.DB).
    ''' </summary>
    Public Enum dbTables
        ''' <summary>
        ''' GetTableName uses the member's name as the table name in SQL, so each member must be
        ''' spelled exactly like its table; renaming one points every query built from it at another
        ''' table.
        ''' </summary>
        EnumeratedMessages
        PollMessages
        Params
        Messages
        Forms
        Logs
        Schemes
        ninja_poll_incoming_month_distinct
        license_calculation_calranex_pdf
        license_calculation_external_scheme_definitions
        license_calculation_pdf_temp
        ninja_keys_license_codes
        ninja_keys_request_license_calculation
        ninja_keys_request_license_history
        ninja_keys_request_license_calculation_hardcopy
        requestCustomers
        requestCalculationUpdates
        requestCalculationCancellations
    End Enum

    Public Class Intern
        Public Enum MessagePosition
            Center
            TopLeft
            TopRight
            BottomLeft
            BottomRight
        End Enum

        Public Enum MessageLevel
            Scheme
            Group
            User
        End Enum
    End Class

    ''' <summary>
    ''' Values count from 0 in declaration order, so inserting a member above another renumbers it.
    ''' </summary>
    Public Enum ParamsTypes
        SchemeParams
        CustomerEncryptedParams
    End Enum

    Public Enum MessageTypes
        Information
        Warning
        ''' <summary>
        ''' Bracketed because Error is a reserved word; the member's name as text is still Error.
        ''' </summary>
        [Error]
        LicenseExpired
        UpdateAvailable
    End Enum

    Public Enum FormType
        Message
        Login
        Survey
    End Enum

End Namespace
