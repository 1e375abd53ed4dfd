' Stand-in for NetSparkleUpdater, which no registry here serves. At each interval it reads the appcast, notes
' the check time under HKCU\BuildRegistryPath() and, when the appcast names a newer version than the running
' one, asks the user in a window that the UIFactory makes; on yes it raises the events that close the
' program. It downloads and installs nothing.
Imports System.ComponentModel
Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Win32
Imports NetSparkleUpdater.AssemblyAccessors
Imports NetSparkleUpdater.Configurations
Imports NetSparkleUpdater.Enums
Imports NetSparkleUpdater.SignatureVerifiers
Imports NetSparkleUpdater.UI.WPF

Namespace NetSparkleUpdater
    Public Class SparkleUpdater
        Implements IDisposable

        Private ReadOnly _appcastUrl As String
        Private _timer As Timer

        ''' <summary>
        ''' The signatureVerifier argument is dropped here; the real NetSparkle updater keeps it to
        ''' check the signatures of the updates it downloads.
        ''' </summary>
        Public Sub New(appcastUrl As String, signatureVerifier As DSAChecker)
            _appcastUrl = appcastUrl
        End Sub

        Public Property Configuration As RegistryConfiguration
        Public Property UIFactory As UIFactory
        ''' <summary>Kept; the stand-in always asks on the program's main thread.</summary>
        Public Property ShowsUIOnMainThread As Boolean
        Public Property SecurityProtocolType As SecurityProtocolType

        Public Event PreparingToExit(sender As Object, e As CancelEventArgs)
        Public Event PreparingToExitAsync(sender As Object, e As CancelEventArgs)
        Public Event CloseApplicationAsync()

        ''' <summary>
        ''' forceInitialCheck is ignored and LastCheckTime is only written, never read; in
        ''' NetSparkle the last check time can hold off the first check, and forceInitialCheck makes
        ''' that check run anyway.
        ''' </summary>
        Public Sub StartLoop(doInitialCheck As Boolean, forceInitialCheck As Boolean, checkFrequency As TimeSpan)
            _timer = New Timer(AddressOf Check, Nothing, If(doInitialCheck, TimeSpan.Zero, checkFrequency), checkFrequency)
        End Sub

        Private Sub Check(state As Object)
            Try
                ServicePointManager.SecurityProtocol = SecurityProtocolType
                Dim appcast As XDocument
                Using client As New WebClient
                    appcast = XDocument.Parse(client.DownloadString(_appcastUrl))
                End Using
                Using key = Registry.CurrentUser.CreateSubKey(Configuration.BuildRegistryPath())
                    key.SetValue("LastCheckTime", Date.UtcNow.ToString("o"))
                End Using
                Dim newest = appcast.Descendants.Attributes.Where(Function(a) a.Name.LocalName = "version").
                    Select(Function(a) New Version(a.Value)).DefaultIfEmpty(New Version).Max
                If newest > Configuration.AssemblyAccessor.Version Then Application.Current.Dispatcher.Invoke(Sub() OfferUpdate(newest))
            Catch ex As Exception
                Trace.TraceWarning($"Update check failed: {ex.Message}")
            End Try
        End Sub

        Private Sub OfferUpdate(version As Version)
            If UIFactory Is Nothing OrElse Not UIFactory.AskToUpdate(version) Then Return
            Dim e As New CancelEventArgs
            RaiseEvent PreparingToExit(Me, e)
            RaiseEvent PreparingToExitAsync(Me, e)
            If Not e.Cancel Then RaiseEvent CloseApplicationAsync()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _timer?.Dispose()
        End Sub
    End Class
End Namespace

Namespace NetSparkleUpdater.Enums
    Public Enum SecurityMode
        UseIfPossible
    End Enum
End Namespace

Namespace NetSparkleUpdater.SignatureVerifiers
    ''' <summary>Kept for the call: the stand-in downloads nothing, so nothing is verified.</summary>
    Public Class DSAChecker
        Public Sub New(mode As SecurityMode, publicKey As String, publicKeyFile As String)
        End Sub
    End Class
End Namespace

Namespace NetSparkleUpdater.AssemblyAccessors
    ''' <summary>The running version: the file version of the assembly at the path, or of the entry assembly.</summary>
    Public Class AssemblyReflectionAccessor
        Friend ReadOnly Version As Version

        Public Sub New(assemblyPath As String)
            Version = New Version(FileVersionInfo.GetVersionInfo(If(assemblyPath, Assembly.GetEntryAssembly.Location)).FileVersion)
        End Sub
    End Class
End Namespace

Namespace NetSparkleUpdater.Configurations
    Public Class RegistryConfiguration
        Friend ReadOnly AssemblyAccessor As AssemblyReflectionAccessor

        Public Sub New(accessor As AssemblyReflectionAccessor)
            AssemblyAccessor = accessor
        End Sub

        Public Overridable Function BuildRegistryPath() As String
            Return $"SOFTWARE\{Assembly.GetEntryAssembly.GetName.Name}"
        End Function
    End Class
End Namespace

Namespace NetSparkleUpdater.UI.WPF
    Public Class UIFactory
        Private ReadOnly _icon As ImageSource

        Public Sub New(applicationIcon As ImageSource)
            _icon = applicationIcon
        End Sub

        Public Property ProcessWindowAfterInit As Action(Of Window, UIFactory)

        Friend Function AskToUpdate(version As Version) As Boolean
            Dim text As New TextBlock With {.Text = $"Version {version} is available. Close the program now to update it?"}
            Return AskInWindow("Software update", text, Application.Current.MainWindow, "Yes", "No",
                               Sub(win)
                                   win.Icon = _icon
                                   ProcessWindowAfterInit?.Invoke(win, Me)
                               End Sub)
        End Function
    End Class

    Public NotInheritable Class IconUtilities
        Public Shared Function ToImageSource(icon As System.Drawing.Icon) As ImageSource
            Return System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(icon.Handle, Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions())
        End Function
    End Class
End Namespace
