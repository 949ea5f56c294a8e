' Stand-in for the server-licence check, which loads and validates the licence with the vendor's
' licence server. That server can't be reached here, so the check always refuses.
Public Class LicenseServer
    Public Shared Function LoadLicense() As AutoprovLibs.ServerLicense.Lic
        Return New AutoprovLibs.ServerLicense.Lic With {.customerGUID = ""}
    End Function
End Class
