Imports System.Web

''' <summary>
''' Test-only: a request that carries the header X-Test-Licence: granted runs under a licence of
''' the vendor's own customer; any other request under the licence check's own answer.
''' </summary>
Public Class TestLicenseModule
    Implements IHttpModule

    Public Sub Init(app As HttpApplication) Implements IHttpModule.Init
        AddHandler app.BeginRequest, Sub(sender, e)
                                         Dim licence = LicenseServer.LoadLicense()
                                         If app.Request.Headers("X-Test-Licence") = "granted" Then
                                             licence = New AutoprovLibs.ServerLicense.Lic With {.customerGUID = HelpersAutoprov.Common.VendorCustomerGUID}
                                             licence.Licensing.Enabled = True
                                         End If
                                         app.Application("AppVarName_License") = licence
                                     End Sub
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub
End Class
