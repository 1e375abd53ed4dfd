Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Windows.Media
Imports System.Xml.Linq
Imports GaldeLio.AudioMonitorCore6
Imports System.Windows
Imports Prism.Ioc
Imports System.Drawing
Imports Telerik.Windows.Controls
Imports Newtonsoft.Json
Imports NetSparkleUpdater
Imports NetSparkleUpdater.AssemblyAccessors
Imports NetSparkleUpdater.Configurations
Imports NetSparkleUpdater.Enums
Imports NetSparkleUpdater.Interfaces
Imports NetSparkleUpdater.SignatureVerifiers
Imports NetSparkleUpdater.UI.WPF
Imports System.Net.Security
Imports System.Windows.Threading

''' <summary>
''' Runs the WPF application that hosts an audio monitor. On startup it sets up debugging, metrics,
''' user settings and theme, then runs the shared startup checks. Next it finds, migrates or creates
''' the XML settings file and loads it, prompting the user when it can't be read. It then builds the
''' monitor subclass that matches the configured source type, shows the main window and starts the
''' periodic update checker. Silence changes raised by the monitor launch the configured
''' applications and URLs. Shutdown goes through ShutdownApplicationAsync, which `_IsShutdown` makes
''' run once, whether it is reached from the Exit event or from the updater's close request.
''' </summary>
Class Application
    ''' <summary>
    ''' Set only when the Windows session is ending; nothing in this class reads it.
    ''' </summary>
    Public ShutdownInProgress As Boolean

    ''' <summary>
    ''' Makes the updater keep its state under the application's shared per-user registry key plus
    ''' an "AutoUpdate" subkey, instead of its default path.
    ''' </summary>
    Private Class SparkleBRRegistryConfiguration
        Inherits RegistryConfiguration
        Public Sub New(referenceAssembly As String)
            MyBase.New(New AssemblyReflectionAccessor(referenceAssembly))
        End Sub
        Public Overrides Function BuildRegistryPath() As String
            Return AudioMonitorApplicationShared.SharedHkcuRegistryKey & "\AutoUpdate"
        End Function
    End Class

    ''' <summary>
    ''' Guards ShutdownApplicationAsync so the monitor shutdown, settings save and window close
    ''' happen at most once.
    ''' </summary>
    Private _IsShutdown As Boolean
    ''' <summary>
    ''' Backing field for ExitInProgress; SparkleHandler_CloseApplicationAsync and
    ''' ShutdownApplicationAsync set it so that Application_Exit does not start a second shutdown.
    ''' </summary>
    Private _ExitInProgress As Boolean
    Public Const COMPONENTNAME As String = "AudioMonitor"
    Public AppMetrics As New Common6.Metrics(Me, False)
    Public Const RAYGUN_ID As String = "<raygun-api-key>"

    ''' <summary>
    ''' Declared WithEvents so the IsSilentChanged handler follows whatever instance is assigned;
    ''' assigning Nothing detaches it.
    ''' </summary>
    Private WithEvents _AudioMonitor As AudioMonitorBase

    Public Property AudioMonitor As AudioMonitorBase
        Get
            Return _AudioMonitor
        End Get
        Set(value As AudioMonitorBase)
            ' Assigns whenever the field is empty, or when the new value is not Equal to the
            ' current one; passing Nothing over an existing monitor therefore clears it.
            If _AudioMonitor Is Nothing OrElse Not _AudioMonitor.Equals(value) Then
                _AudioMonitor = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts the "on silence start" application and URL request when silence begins, and the "on
    ''' silence end" pair when it ends; neither call is awaited, so the monitor's event is not held
    ''' up.
    ''' </summary>
    Private Sub _AudioMonitor_IsSilentChanged(sender As AudioMonitorBase, e As AudioMonitorBase.SilentChangedEventArgs) _
        Handles _AudioMonitor.IsSilentChanged
        ' A sender without settings has no actions configured, so the event is ignored.
        If sender IsNot Nothing AndAlso sender.Settings IsNot Nothing Then
            With sender.Settings
                If e.IsSilent Then
                    .ApplicationOnSilenceStart.ExecuteAsync(False)
                    GetUrlAsync(.UrlOnSilenceStart, False)
                Else
                    .ApplicationOnSilenceEnd.ExecuteAsync(False)
                    GetUrlAsync(.UrlOnSilenceEnd, False)
                End If
            End With
        End If
    End Sub

    Public Property ExitInProgress As Boolean
        Get
            Return _ExitInProgress
        End Get
        Friend Set(value As Boolean)
            ' Writes only when the value changes.
            If Not _ExitInProgress.Equals(value) Then
                _ExitInProgress = value
            End If
        End Set
    End Property

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

        Xceed.Wpf.Toolkit.Licenser.LicenseKey = "<xceed-license-key>"

        ' Debugging is set up from the command line before anything else, so that the entry and
        ' exit tracing and the error reports below work.
        ___BRDebug.InitDebug(Environment.GetCommandLineArgs().ToList)
        AudioMonitorShared.SetDebugMode(___BRDebug.SharedConfig)

        Dim exitCode As AudioMonitorApplicationShared.ExitCodesEnum

        Dim settings As AudioMonitorSettings
        Dim srcFile As XDocument

        ___BRDebug.EnterMethod2()

        GaldeLio.Common6.Metrics.SetRaygunUserId(Environment.MachineName)
        AppMetrics.InitializeApplication(New Common6.Metrics.InitMetricsParams("InstrumentationKey=<instrumentation-key>;IngestionEndpoint=https://uksouth-1.in.applicationinsights.azure.com/;LiveEndpoint=https://uksouth.livediagnostics.monitor.azure.com/", RAYGUN_ID, True), COMPONENTNAME)

        ' When the flag is set, user settings from the previous version are copied forward once;
        ' clearing and saving the flag stops it happening on later runs.
        If My.Settings.UpgradeRequired Then
            My.Settings.Upgrade()
            My.Settings.UpgradeRequired = False
            My.Settings.Save()
        End If

        ' The theme is chosen before any window exists, so every window created later uses it.
        GaldeLio.Common6.UI.TelerikMethods.SetTheme(If(My.Settings.DarkTheme = True, Common6.UI.TelerikMethods.ThemeEnum.ThemeDark, Common6.UI.TelerikMethods.ThemeEnum.ThemeLight), My.Application.Resources.MergedDictionaries)

        ' Any result other than Ok ends the application with that exit code before the settings
        ' file is touched.
        exitCode = AudioMonitorApplicationShared.StartupAudioMonitor()
        If exitCode <> AudioMonitorApplicationShared.ExitCodesEnum.Ok Then
            ___BRDebug.ExitMethod2(, String.Format("Failed to startup {0}", exitCode.ToString))

            Shutdown(exitCode)
            Exit Sub
        End If

        AudioMonitorApplicationShared.SettingsFilename = $"{AudioMonitorApplicationShared.LocalFilesPath}\{COMPONENTNAME}Settings.xml"

        ___BRDebug.Append($"Reading settings file '{AudioMonitorApplicationShared.SettingsFilename}'")

        settings = New AudioMonitorSettings

        ' When there is no settings file yet, the app tries to copy the one kept in the older
        ' "Audio Monitor v5" folder; a failed copy is ignored and falls through to the defaults
        ' below.
        If Not File.Exists(AudioMonitorApplicationShared.SettingsFilename) Then
            Const basename As String = "Audio Monitor v5"
            Dim fname = $"{ ___BRGeneral.GetLocalFilesDirectory(AudioMonitorApplicationShared.ProfileName)}\{basename}\{COMPONENTNAME}Settings.xml"
            If ___BRGeneral.CheckFileExists(fname) Then
                Try
                    File.Copy(fname, AudioMonitorApplicationShared.SettingsFilename)
                Catch ex As Exception

                End Try
            End If
        End If

        ' Checked again because the file may still be missing, either because there was no legacy
        ' file or because the copy failed; defaults are written, and if that write fails the app
        ' exits with SettingsFailed.
        If Not File.Exists(AudioMonitorApplicationShared.SettingsFilename) Then
            Try

                ___BRDebug.Append("File not found, writing defaults")

                File.WriteAllText(AudioMonitorApplicationShared.SettingsFilename, settings.GetXml(True).ToString)

            Catch ex As Exception
                ___BRDebug.ReportError($"creating the settings file'{AudioMonitorApplicationShared.SettingsFilename}'", ex, AudioMonitorApplicationShared.CmdLineSilent, False)
                Shutdown(AudioMonitorApplicationShared.ExitCodesEnum.SettingsFailed)
                ___BRDebug.ExitMethod2(, "Failed to write default settings file")
                Return
            End Try
        End If

        Try
            ___BRDebug.Append("File found, reading contents")

            srcFile = XDocument.Load(AudioMonitorApplicationShared.SettingsFilename)

            ' When the file's XML cannot be applied, the settings dialog is shown, seeded with the
            ' defaults; Nothing from the dialog means the user cancelled, and the app exits with
            ' SettingsCancelled.
            If Not settings.SetXml(srcFile.Root) Then
                ___BRDebug.Append("Settings not read, displaying settings dialog")
                Dim newSettings = AudioMonitorMethods.ShowSettings(My.Application.MainWindow, settings.GetXml(True), True, True)
                If newSettings Is Nothing Then
                    ___BRDebug.ExitMethod2(, "User cancelled settings dialog")
                    Shutdown(AudioMonitorApplicationShared.ExitCodesEnum.SettingsCancelled)
                    Exit Sub
                End If
                ___BRDebug.Append("Writing new settings to file")

                File.WriteAllText(AudioMonitorApplicationShared.SettingsFilename, newSettings.ToString)

                ' Applies the XML that was just saved; the result of this second SetXml is not
                ' checked.
                settings.SetXml(newSettings)
            End If

            ' Chooses the monitor implementation by source type; a type not listed here leaves
            ' AudioMonitor as Nothing.
            Select Case settings.Source.SourceType
                Case AudioMonitorSource.SourceTypeEnum.sourcetype_linein
                    AudioMonitor = New AudioMonitorLineIn(settings)

                Case AudioMonitorSource.SourceTypeEnum.sourcetype_remotetcp
                    AudioMonitor = New AudioMonitorRemoteTCP(settings)

                Case AudioMonitorSource.SourceTypeEnum.sourcetype_loopbackcapture
                    AudioMonitor = New AudioMonitorLoopbackCapture(settings)

                Case AudioMonitorSource.SourceTypeEnum.sourcetype_stream
                    AudioMonitor = New AudioMonitorStream(settings)

            End Select
        Catch ex As Exception
            ' A read or parse failure is reported, but startup carries on, so the main window can
            ' open without a monitor.
            ___BRDebug.ReportError($"reading the settings file'{AudioMonitorApplicationShared.SettingsFilename}'", ex, AudioMonitorApplicationShared.CmdLineSilent, True)

        End Try

        ' Reached after every settings path that did not exit early, including the error path
        ' above.
        MainWindow = New MainWindow
        MainWindow.Show()

        ' The update check is started last, once the main window is visible.
        SetupUpdateHandler()

        ___BRDebug.ExitMethod2()
    End Sub

    Friend WithEvents SparkleHandler As SparkleUpdater

    Public Const AM6_UPDATE_LOCATION As String = "https://updates.example/am6update"

    ''' <summary>
    ''' Disposes any earlier updater first, so calling this again does not leave two update loops
    ''' running.
    ''' </summary>
    Friend Sub SetupUpdateHandler()
        If SparkleHandler IsNot Nothing Then
            SparkleHandler.Dispose()
            SparkleHandler = Nothing
        End If

        ' The entry executable's path, used only to pull its icon for the update dialogs.
        Dim referenceAssembly As String = Reflection.Assembly.GetEntryAssembly.ManifestModule.FullyQualifiedName

        Try
            ' DSA signatures are checked against the key in "NetSparkle_DSA.pub" when possible;
            ' the custom configuration keeps update state in the registry path above.
            SparkleHandler = New SparkleUpdater(AM6_UPDATE_LOCATION,
            New DSAChecker(SecurityMode.UseIfPossible, Nothing, "NetSparkle_DSA.pub")
            ) With {
                .Configuration = New SparkleBRRegistryConfiguration(Nothing)
             }

            Using appIcon As Icon = Icon.ExtractAssociatedIcon(referenceAssembly)
                Dim uiFactory As New UIFactory(IconUtilities.ToImageSource(appIcon))

                ' Dark colours are applied to the updater's windows when either the current theme
                ' or the saved setting is dark.
                If Common6.UI.TelerikMethods.Current.IsDarkTheme = True OrElse My.Settings.DarkTheme = True Then
                    uiFactory.ProcessWindowAfterInit = Sub(win As Window, factory As UIFactory) SetWindowColors(win)
                End If

                SparkleHandler.UIFactory = uiFactory
            End Using

            ' The updater shows its UI on its own threads, uses TLS 1.2, checks at once and then
            ' every seven days.
            SparkleHandler.ShowsUIOnMainThread = False
            SparkleHandler.SecurityProtocolType = SecurityProtocolType.Tls12
            SparkleHandler.StartLoop(True, True, TimeSpan.FromDays(7))

        Catch ex As Exception
            ' Any failure while setting up the updater is reported, and the application keeps
            ' running without update checks.
            ___BRDebug.ReportError($"checking the Updates server for any updates for {My.Application.Info.ProductName}", ex, False, True)

        End Try
    End Sub

    ''' <summary>
    ''' Applies the palette's main background and foreground; the attached TextBlock foreground
    ''' makes text inside the window use the same colour.
    ''' </summary>
    Public Shared Sub SetWindowColors(win As Window)
        win.Background = New SolidColorBrush(Office2019Palette.Palette.MainBackgroundColor)
        win.Foreground = New SolidColorBrush(Office2019Palette.Palette.MainForegroundColor)
        System.Windows.Controls.TextBlock.SetForeground(win, New SolidColorBrush(Office2019Palette.Palette.MainForegroundColor))
    End Sub

    ''' <summary>
    ''' Records the same metric event as the synchronous handler below, so the exit is tracked
    ''' whichever of the two events is raised.
    ''' </summary>
    Private Async Function SparkleHandler_PreparingToExitAsync(sender As Object, e As CancelEventArgs) As Task Handles SparkleHandler.PreparingToExitAsync
        AppMetrics.TrackEvent("ExitForAutomaticUpdate")
        Await Task.CompletedTask
    End Function

    Private Sub SparkleHandler_PreparingToExit(sender As Object, e As CancelEventArgs) Handles SparkleHandler.PreparingToExit
        AppMetrics.TrackEvent("ExitForAutomaticUpdate")
    End Sub

    ''' <summary>
    ''' Sets ExitInProgress first so that Application_Exit does not run a second shutdown; errors
    ''' from closing or shutting down are ignored, and Shutdown is still requested on the
    ''' dispatcher.
    ''' </summary>
    Private Async Function SparkleHandler_CloseApplicationAsync() As Task Handles SparkleHandler.CloseApplicationAsync
        ExitInProgress = True

        Try
            Common6.DispatchService.Invoke(Sub() MainWindow.Close())
            Await ShutdownApplicationAsync()

        Catch
        End Try

        Await Dispatcher.InvokeAsync(Sub() Shutdown())
    End Function

    ''' <summary>
    ''' Requests the URL and reads the whole response only to complete the request; a null or empty
    ''' URL does nothing, and failures are reported with the given silentMode.
    ''' </summary>
    Private Async Sub GetUrlAsync(url As String, Optional silentMode As Boolean = True)
        If Not String.IsNullOrEmpty(url) Then
            Dim req As WebRequest

            Try
                req = WebRequest.Create(url)

                Using resp = Await req.GetResponseAsync
                    Using stream = resp.GetResponseStream()
                        Dim html = New StreamReader(stream).ReadToEnd()
                    End Using
                End Using
            Catch ex As Exception
                ___BRDebug.ReportError($"opening the silence notification url '{url}'", ex, silentMode, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shuts down in order: awaits the monitor's own shutdown, saves user settings, closes the main
    ''' window, then ends the application; repeat calls return at once.
    ''' </summary>
    Friend Async Function ShutdownApplicationAsync() As Task
        ___BRDebug.EnterMethod2()
        ExitInProgress = True

        If _IsShutdown Then
            ___BRDebug.ExitMethod2(, "Already shutdown")
            Return
        End If

        _IsShutdown = True

        If AudioMonitor IsNot Nothing Then
            ' The reference is cleared only after the monitor has finished, which also detaches
            ' the silence handler.
            Await AudioMonitor.ShutdownAsync
            AudioMonitor = Nothing
        End If

        Try
            ' A failure to save is ignored so that the rest of the shutdown still runs.
            My.Settings.Save()
        Catch
        End Try

        If MainWindow IsNot Nothing Then
            MainWindow.Close()
        End If

        ___BRDebug.ExitMethod2()

        My.Application.Shutdown()
    End Function

    ''' <summary>
    ''' Runs the full shutdown only when it has not happened yet, when the exit code is not
    ''' AlreadyRunning, and when no updater-driven exit is already in progress.
    ''' </summary>
    Private Async Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.[Exit]
        ___BRDebug.EnterMethod2(, $"Exit Code: {e.ApplicationExitCode}")

        If _IsShutdown = False AndAlso e.ApplicationExitCode <> AudioMonitorApplicationShared.ExitCodesEnum.AlreadyRunning AndAlso ExitInProgress = False Then
            Await ShutdownApplicationAsync()
        End If
    End Sub

    ''' <summary>
    ''' Only records that the session is ending; the session end is not cancelled.
    ''' </summary>
    Private Sub Application_SessionEnding(sender As Object, e As SessionEndingCancelEventArgs) Handles Me.SessionEnding
        ShutdownInProgress = True
    End Sub
End Class
