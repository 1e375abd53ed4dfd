' Stand-in for GaldeLio.Common6, the maker's common library, which cannot be had: a small working
' replacement with the members that the program calls.
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6

    ''' <summary>The debug log: written to System.Diagnostics.Trace once /debug is on the command line.</summary>
    Public NotInheritable Class ___BRDebug
        Public Shared Property SharedConfig As Boolean

        Public Shared Sub InitDebug(args As List(Of String))
            SharedConfig = args.Exists(Function(a) a.Equals("/debug", StringComparison.OrdinalIgnoreCase))
        End Sub

        Public Shared Sub Append(text As String)
            If SharedConfig Then Trace.WriteLine($"{Date.Now:HH:mm:ss.fff} {text}")
        End Sub

        Public Shared Sub EnterMethod2(<CallerMemberName> Optional caller As String = "", Optional message As String = "")
            Append($"> {caller} {message}")
        End Sub

        Public Shared Sub ExitMethod2(<CallerMemberName> Optional caller As String = "", Optional message As String = "")
            Append($"< {caller} {message}")
        End Sub

        Public Shared Sub ExitMethod(message As String)
            Append($"< {message}")
        End Sub

        ''' <summary>Logs a failure and, unless silent, tells the user; showDetails shows the whole exception.</summary>
        Public Shared Sub ReportError(action As String, ex As Exception, silent As Boolean, showDetails As Boolean)
            Trace.TraceError($"Error {action}: {ex}")
            If Not silent Then TellUser($"An error occurred {action}:{vbCrLf}{If(showDetails, ex.ToString, ex.Message)}")
        End Sub

        ' Apart, so that code run without WPF never compiles a call to MessageBox.
        Private Shared Sub TellUser(text As String)
            MessageBox.Show(text, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Sub
    End Class

    Public NotInheritable Class ___BRGeneral
        Public Shared Function GetLocalFilesDirectory(profile As String) As String
            Return $"{Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)}\GaldeLio\Profiles\{profile}"
        End Function

        Public Shared Function CheckFileExists(path As String) As Boolean
            Return File.Exists(path)
        End Function
    End Class

    Public NotInheritable Class SharedMethods
        Public Shared Function CreateDirectory(path As String, silent As Boolean) As Boolean
            Try
                Directory.CreateDirectory(path)
                Return True
            Catch ex As Exception
                ___BRDebug.ReportError($"creating the folder '{path}'", ex, silent, False)
                Return False
            End Try
        End Function
    End Class

    Public Module ModGeneral
        ''' <summary>The text after key and separator, up to the terminator; "" when the key is absent.</summary>
        Public Function GetStringSection2(text As String, key As String, separator As String, caseSensitive As Boolean, terminator As String, trim As Boolean) As String
            Dim start = text.IndexOf(key & separator, If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase))
            If start < 0 Then Return ""
            Dim value = text.Substring(start + key.Length + separator.Length)
            Dim last = value.IndexOf(terminator, StringComparison.Ordinal)
            If last >= 0 Then value = value.Substring(0, last)
            Return If(trim, value.Trim, value)
        End Function
    End Module

    Public NotInheritable Class Profiles
        ''' <summary>More than one profile folder.</summary>
        Public Shared ReadOnly Property IsMultiProfilesEnabled As Boolean
            Get
                Return ProfileNames().Length > 1
            End Get
        End Property

        Friend Shared Function ProfileNames() As String()
            Dim root = ___BRGeneral.GetLocalFilesDirectory("")
            Return If(Directory.Exists(root), Directory.GetDirectories(root).Select(AddressOf Path.GetFileName).ToArray, {})
        End Function
    End Class

    Public Class SelectProfileParams
        Public Property SelectedProfileName As String
    End Class

    Public Class ProfileDescription
        <Flags> Public Enum LocationTypeFlags
            mtsMachineSpecificProfiles = 1
        End Enum
    End Class

    ''' <summary>Lists the profile folders. Code run without WPF names it, so it derives from no WPF type.</summary>
    Public NotInheritable Class SelectProfileWindow
        Public Shared Function Show(flags As ProfileDescription.LocationTypeFlags, owner As Object, params As SelectProfileParams) As String
            Dim list As New ListBox With {.ItemsSource = Profiles.ProfileNames, .SelectedItem = params.SelectedProfileName, .MinWidth = 200}
            If Not AskInWindow("Select a profile", list, TryCast(owner, Window), "OK", "Cancel") OrElse list.SelectedItem Is Nothing Then Return ""
            params.SelectedProfileName = CStr(list.SelectedItem)
            Return params.SelectedProfileName
        End Function
    End Class

    ''' <summary>Telemetry cannot be reached: each event goes to the debug log and nothing is sent.</summary>
    Public Class Metrics
        Public Sub New(owner As Object, sendImmediately As Boolean)
        End Sub

        Public Sub InitializeApplication(params As InitMetricsParams, component As String)
            ___BRDebug.Append($"Metrics: {component} started")
        End Sub

        Public Sub TrackEvent(name As String)
            ___BRDebug.Append($"Metrics event: {name}")
        End Sub

        Public Shared Sub SetRaygunUserId(id As String)
            ___BRDebug.Append($"Metrics user: {id}")
        End Sub

        Public Class InitMetricsParams
            Public Sub New(connection As String, raygunKey As String, enabled As Boolean)
            End Sub
        End Class

        Public Class WindowWatcher
            Private ReadOnly _windowName As String

            Public Sub New(window As Window)
                _windowName = window.GetType().Name
            End Sub

            Public Sub UserClickedOk()
                TrackEvent("OK")
            End Sub

            Public Sub TrackEvent(name As String)
                ___BRDebug.Append($"Metrics event: {_windowName} {name}")
            End Sub
        End Class
    End Class

    Public NotInheritable Class DispatchService
        Public Shared Sub Invoke(action As Action)
            Application.Current.Dispatcher.Invoke(action)
        End Sub
    End Class
End Namespace

Namespace GaldeLio.Common6.UI
    ''' <summary>Sets the palette's colours; with the dark theme every window takes them when it is loaded.</summary>
    Public Class TelerikMethods
        Public Enum ThemeEnum
            ThemeDark
            ThemeLight
        End Enum

        Public Shared ReadOnly Property Current As New TelerikMethods
        Public Property IsDarkTheme As Boolean

        Public Shared Sub SetTheme(theme As ThemeEnum, dictionaries As IList(Of ResourceDictionary))
            Current.IsDarkTheme = theme = ThemeEnum.ThemeDark
            Dim palette = Telerik.Windows.Controls.Office2019Palette.Palette
            palette.MainBackgroundColor = If(Current.IsDarkTheme, Color.FromRgb(&H25, &H25, &H25), Colors.White)
            palette.MainForegroundColor = If(Current.IsDarkTheme, Colors.White, Colors.Black)
            If Current.IsDarkTheme Then EventManager.RegisterClassHandler(GetType(Window), FrameworkElement.LoadedEvent, New RoutedEventHandler(AddressOf ColorWindow))
        End Sub

        Private Shared Sub ColorWindow(sender As Object, e As RoutedEventArgs)
            Dim win = CType(sender, Window), palette = Telerik.Windows.Controls.Office2019Palette.Palette
            win.Background = New SolidColorBrush(palette.MainBackgroundColor)
            win.Foreground = New SolidColorBrush(palette.MainForegroundColor)
            TextBlock.SetForeground(win, win.Foreground)
        End Sub
    End Class
End Namespace
