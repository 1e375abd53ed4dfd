' Shows a modal About dialog that fills its text blocks from the application's assembly info and
' file version resource when it loads. ExecuteDisplay, reached through the shared DisplayCommand,
' creates the dialog with an owner and blocks until it closes. The Loaded handler stores the
' License.txt path that the license link later opens. A WindowWatcher shared by the handlers
' records the OK click and the link click.
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports Prism.Commands
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.AudioMonitor6.My.Resources

Partial Friend Class AboutDialog
    Public Sub New()
        _WindowWatcher = New WindowWatcher(Me)

        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Created in the constructor and used by both click handlers to report user actions.
    ''' </summary>
    Private ReadOnly _WindowWatcher As WindowWatcher

#Region "Ok Button Click"

    ''' <summary>
    ''' Handle the click event on the OK button.
    ''' </summary>
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        _WindowWatcher.UserClickedOk()

        ' Setting DialogResult ends the ShowDialog call in ExecuteDisplay.
        Me.DialogResult = True
    End Sub
#End Region

    ''' <summary>
    ''' Returns the assembly's informational (product) version.
    ''' </summary>
    Public Function GetInformationalVersion(ByVal myAssembly As Assembly) As String
        Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(myAssembly.Location)
        Return versionInfo.ProductVersion
    End Function

#Region "Assembly Attribute Accessors"

    Private Sub AboutWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Set the title of the form
        ' If the assembly info is not empty then use the friendly title
        Dim FriendlyTitle As String
        If My.Application.Info.Title <> "" Then
            FriendlyTitle = My.Application.Info.Title
        Else
            FriendlyTitle = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If
        Me.Title = String.Format(GeneralResources.About0Text, FriendlyTitle)

        ' Initialize all of the text displayed on the About Box.
        productnameTextBlock.Text = My.Application.Info.ProductName

        Dim Info As FileVersionInfo = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location)

        Dim fileVersion As String = Info.FileVersion
        Dim informationalVersion As String = Me.GetInformationalVersion(System.Windows.Application.ResourceAssembly)
        ' Visual Basic treats Nothing as an empty string in this comparison, so a missing or empty
        ' product version falls back to the assembly version.
        If informationalVersion <= "" Then informationalVersion = My.Application.Info.Version.ToString()

        versionTextBlock.Text = String.Format(GeneralResources.Version0V1Text, informationalVersion, fileVersion)

        ' Build parts above 17000 are decoded as a build time: the thousands give the years after
        ' 2000, and the remainder gives the day of the year counted from one. The private part
        ' holds hours times 100 plus minutes, so 1430 adds 14 hours 30 minutes. A value that makes
        ' no valid time leaves the text unchanged.
        If Info.FileBuildPart > 17000 Then
            Dim buildPart As Integer = Info.FileBuildPart
            Dim privatePart As Integer = Info.FilePrivatePart
            Try
                Dim tmp As New DateTime(2000 + buildPart \ 1000, 1, 1)
                tmp = tmp.AddDays(buildPart Mod 1000)
                tmp = tmp.AddDays(-1)
                tmp = tmp.AddHours(privatePart \ 100)
                Dim builtDate As DateTime = tmp.AddMinutes(privatePart Mod 100)
                builtTextBlock.Text = String.Format(GeneralResources.Built0Text, builtDate.ToString())
            Catch ex As Exception
            End Try
        Else
            builtTextBlock.Text = ""
        End If

        copyrightTextBlock.Text = My.Application.Info.Copyright
        companyTextBlock.Text = My.Application.Info.CompanyName
        descriptionTextBlock.Text = My.Application.Info.Description
        _AdditionalLicenseTextFilename = Path.Combine(My.Application.Info.DirectoryPath, "License.txt")
        ' The link is shown only when License.txt exists beside the application.
        AdditionaLicenseTextBlock.Visibility = If(File.Exists(_AdditionalLicenseTextFilename), Visibility.Visible, Visibility.Collapsed)
    End Sub
#End Region

#Region "Display"

    ''' <summary>
    ''' A shared command so views can open the dialog, passing the owner window as the parameter.
    ''' </summary>
    Public Shared Property DisplayCommand As DelegateCommand(Of Window) = New DelegateCommand(Of Window)(AddressOf ExecuteDisplay)

    Public Shared Sub ExecuteDisplay(owner As Window)
        Dim AboutBox = New AboutDialog With {.Owner = owner}
        AboutBox.ShowDialog()
        AboutBox.Close()
    End Sub
#End Region

    ''' <summary>
    ''' On the click for the license link, open the license text file
    ''' </summary>
    Private Sub LicenseHyperLink_Click(sender As Object, e As RoutedEventArgs) Handles LicenseHyperLink.Click
        _WindowWatcher.TrackEvent("LicenseHyperLink")

        Try
            ' Opens the file with its associated program; any failure is ignored.
            Process.Start(_AdditionalLicenseTextFilename)
        Catch ex As Exception

        End Try
    End Sub

    Private _AdditionalLicenseTextFilename As String
End Class
