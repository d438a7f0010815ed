' STAND-IN: replaces the third-party licensing library's ExtendedLicenseProvider, which no
' package registry serves. It stands for a licence server and always refuses: it grants no
' licence to any type.
Imports System.ComponentModel

Public Class ExtendedLicenseProvider
    Inherits LicenseProvider

    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
        If allowExceptions Then
            Throw New LicenseException(type, instance, "No licence is granted.")
        End If
        Return Nothing
    End Function
End Class
