Namespace HelpersAutoprov

    Public Class DB
        ''' <summary>Each dbTables member is named after its table.</summary>
        Public Shared Function GetTableName(table As AutoprovConsts.dbTables) As String
            Return table.ToString
        End Function
    End Class

    Public Class Application
        ''' <summary>A variable of the site's application state.</summary>
        Public Shared Function GetApplicationGlobalVariable(name As String) As Object
            Return HttpContext.Current.Application(name)
        End Function
    End Class

    Public Class Params
        Public Enum paramsListDelimiter
            Ampersand
        End Enum

        ''' <summary>The value of paramName in a list of name=value pairs, or "" when it is not there.</summary>
        Public Shared Function GetParamValue(params As String, paramName As String, delimiter As paramsListDelimiter) As String
            For Each pair As String In params.Split("&"c)
                Dim nameValue() As String = pair.Split(New Char() {"="c}, 2)
                If nameValue.Length = 2 AndAlso HelpersObnorelPublic.Common.StringsEqual(nameValue(0), paramName) Then Return nameValue(1)
            Next
            Return ""
        End Function
    End Class

    ''' <summary>The default params that ship with the site in App_Data\default_params.xml.</summary>
    Public Class XmlParams2
        Public Shared Function getParamValue(paramName As String) As String
            Dim doc = System.Xml.Linq.XDocument.Load(AppDataPath("default_params.xml"))
            Dim param = doc.Root.Elements("param").FirstOrDefault(Function(p) HelpersObnorelPublic.Common.StringsEqual(p.@name, paramName))
            Return If(param Is Nothing, "", param.@value)
        End Function
    End Class

    Public Module AppData
        ''' <summary>A file of the App_Data folder of the site's root (of the program's folder outside a site).</summary>
        Public Function AppDataPath(fileName As String) As String
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data", fileName)
        End Function
    End Module

    Namespace Enums
        Public Enum ServiceRequestType
            Licence_add
            Licence_modify
            Licence_remove
        End Enum
    End Namespace

    Namespace licCalc
        Public Class LicensePricing
            Public Property LowerQuantityLimit As Integer
            Public Property UnitPrice As Double

            ''' <summary>
            ''' The tiers in force in the month, from App_Data\license_pricing.xml: those of the
            ''' newest price list valid from that month or before, by ascending lower limit.
            ''' </summary>
            Public Shared Function GetPricing(month As Date) As List(Of LicensePricing)
                Dim lists = System.Xml.Linq.XDocument.Load(AppDataPath("license_pricing.xml")).Root.Elements("prices").Where(Function(p) CDate(p.@validFrom) <= month)
                Dim inForce = lists.OrderBy(Function(p) CDate(p.@validFrom)).LastOrDefault
                If inForce Is Nothing Then Return New List(Of LicensePricing)
                Return inForce.Elements("tier").Select(Function(t) New LicensePricing With {
                    .LowerQuantityLimit = CInt(t.@lowerQuantityLimit),
                    .UnitPrice = Double.Parse(t.@unitPrice, Globalization.CultureInfo.InvariantCulture)}).OrderBy(Function(t) t.LowerQuantityLimit).ToList
            End Function
        End Class
    End Namespace

    Namespace Common
        ''' <summary>The super admin is an agent of type SuperAdmin on the vendor's own licence.</summary>
        Public Module SuperAdmin
            Public Const VendorCustomerGUID As String = "7c1e5a0d3b9f4e26a8d45f0b9c2e6a31"

            Public Function IsMelvaRexSuperAdmin(customerGUID As String, agentType As AgentTypes) As Boolean
                Return HelpersObnorelPublic.Common.StringsEqual(customerGUID, VendorCustomerGUID) AndAlso agentType = AgentTypes.SuperAdmin
            End Function

            Public Function IsGlobalAldeVanSuperAdmin(customerGUID As String, agentType As AgentTypes) As Boolean
                Return IsMelvaRexSuperAdmin(customerGUID, agentType)
            End Function
        End Module
    End Namespace

End Namespace
