''' <summary>The site's application: at start it stores the server licence's answer.</summary>
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(sender As Object, e As EventArgs)
        Application("AppVarName_License") = LicenseServer.LoadLicense()
    End Sub
End Class
