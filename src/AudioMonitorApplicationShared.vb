Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI

Module AudioMonitorApplicationShared

   ''' <summary>
   ''' Windows App Center Application ID for AudioMonitor v6
   ''' </summary>
   Friend Const APPCENTER_APP_ID = "00000000-0000-0000-0000-000000000000"

   ''' <summary>
   ''' Azure AppInsights connection string for AudioMonitor v6
   ''' </summary>
   Friend Const APP_INSIGHTS_CONNSTRING = "InstrumentationKey=<your-instrumentation-key>;IngestionEndpoint=https://uksouth-1.in.applicationinsights.azure.com/;LiveEndpoint=https://uksouth.livediagnostics.monitor.azure.com/"

   ''' <summary>
   ''' /silent was specified on the command line
   ''' </summary>
   Public CmdLineSilent As Boolean

   ''' <summary>
   ''' Profile Name, as text.  eg 'Profile1'  for Classic or 'TestProfile1' for Enterprise 
   ''' </summary>
   Public ProfileName As String = "Profile1"

   ''' <summary>
   ''' Local path where the settings files are stored.
   ''' A subdirectory may be used, so setting files from different profiles are kept in independant
   ''' directories.
   ''' </summary>
   Public LocalFilesPath As String = ""

   Public SettingsFilename As String = ""

   Public ReadOnly SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\AudioMonitor v6"

   ''' <summary>
   ''' Exit code values used when terminating
   ''' </summary>
   Public Enum ExitCodesEnum
      Ok = 0
      NoProfileSelected = 1
      SettingsLocationCreationFailed = 13
      SettingsFailed = 14
      SettingsCancelled = 15
      AlreadyRunning = 99
   End Enum

   ''' <summary>
   ''' Common startup functions for Audio Monitor
   ''' </summary>
   ''' <returns>0 at success, or an error code (>0) if AudioMonitor should terminate</returns>
   Public Function StartupAudioMonitor() As ExitCodesEnum
      ' Any function that is called should use ___BRDebug.ExitMethod as the method is leaving, that is 
      ' before the InitializeComponent() is called.  If InitializeComponent() is called, then
      ' ___BRDebug.MainMethodFinished should be called in a Loaded event handler


      CmdLineSilent = Environment.CommandLine.IndexOf("/silent", StringComparison.InvariantCultureIgnoreCase) >= 0

      '  /Profile argument?
      Dim sProfile As String = ModGeneral.GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
      ' Reached only when the command line has no /Profile value.
      If sProfile = "" Then
         ' With multiple profiles disabled there is no prompt and the fixed default is used.
         If Profiles.IsMultiProfilesEnabled = False Then
            sProfile = "Profile1"
         Else
            Dim params As New SelectProfileParams
            params.SelectedProfileName = My.Settings.LastProfile
            sProfile = SelectProfileWindow.Show(ProfileDescription.LocationTypeFlags.mtsMachineSpecificProfiles, Nothing, params)
            If sProfile = "" Then
               ___BRDebug.ExitMethod("No profile selected")
               Return ExitCodesEnum.NoProfileSelected
            End If
            ' Only an empty return from the window is tested; the name actually used is the one
            ' the window leaves in params.
            sProfile = params.SelectedProfileName
         End If
      End If
      ' Recorded even when taken from /Profile, so the next selection window starts on it.
      My.Settings.LastProfile = sProfile
      ProfileName = sProfile

      ' Set the local files path, and create that directory if it does not exist; particularly
      ' important if we get reference to those files, such as the settings file.
      LocalFilesPath = ___BRGeneral.GetLocalFilesDirectory(sProfile) & "\Audio Monitor v6"
      ' The silent flag is passed along; a failure stops startup with code 13, before any settings
      ' are saved.
      If SharedMethods.CreateDirectory(LocalFilesPath, CmdLineSilent) = False Then
         ___BRDebug.ExitMethod("No profile selected")
         Return ExitCodesEnum.SettingsLocationCreationFailed
      End If

      '-- General Settings
      Try
         ' Persists LastProfile set above; a failure here is swallowed so startup still returns
         ' Ok.
         My.Settings.Save()
      Catch ex As Exception
         ' There's no general "Audio Monitor data error" page.   Ignore any errors
      End Try

      Return ExitCodesEnum.Ok
   End Function

End Module
