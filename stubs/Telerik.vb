' Stand-in for Telerik UI for WPF, which no registry here serves: the palette colours that the program
' reads, light or dark as GaldeLio.Common6.UI.TelerikMethods.SetTheme chose.
Namespace Telerik.Windows.Controls
    Public Class Office2019Palette
        Public Shared ReadOnly Property Palette As New Office2019Palette
        Public Property MainBackgroundColor As Color = Colors.White
        Public Property MainForegroundColor As Color = Colors.Black
    End Class
End Namespace
