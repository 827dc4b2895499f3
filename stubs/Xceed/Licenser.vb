' Stand-in for the Licenser classes of Xceed's Zip, Compression and FTP libraries. The key that the
' callers set is kept as given; this stand-in makes no key and checks none.

Namespace Xceed.Zip
    Public NotInheritable Class Licenser
        Public Shared Property LicenseKey As String
    End Class
End Namespace

Namespace Xceed.Compression.Formats
    Public NotInheritable Class Licenser
        Public Shared Property LicenseKey As String
    End Class
End Namespace

Namespace Xceed.Ftp
    Public NotInheritable Class Licenser
        Public Shared Property LicenseKey As String
    End Class
End Namespace
