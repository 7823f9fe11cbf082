' Stand-in for the DRM licence client's COM interop (MSNETOBJLib.RMGetLicenseClass), which this
' machine does not have. Only the members cSylazaLicense calls. It is a client without DRM: it
' reports no system info and no DRM version, and StoreLicense stores nothing and fails.

Public Class RMGetLicenseClass

    Public Function GetSystemInfo() As String
        Return ""
    End Function

    Public Function GetDRMSecurityVersion() As String
        Return ""
    End Function

    Public Sub StoreLicense(ByVal bstrXMLLicense As String)
        Throw New System.Runtime.InteropServices.COMException("No DRM client on this system; the licence was not stored.", &H80004001)
    End Sub

End Class
