' Stand-in for the Xceed Zip and Ftp licensers, which are not served: only the key that the
' window sets at start is kept.
Namespace Global.Xceed.Zip
    Public Class Licenser
        Public Shared Property LicenseKey As String
    End Class
End Namespace

Namespace Global.Xceed.Ftp
    Public Class Licenser
        Public Shared Property LicenseKey As String
    End Class
End Namespace
