' Stand-in for Xceed's WPF toolkit, which no registry here serves: the licence key is kept; nothing here
' checks it.
Namespace Xceed.Wpf.Toolkit
    Public NotInheritable Class Licenser
        Public Shared Property LicenseKey As String
    End Class
End Namespace
