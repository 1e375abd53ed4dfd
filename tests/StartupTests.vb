''' <summary>
''' Checks that startup, with "Other" saved as the last profile, returns Ok, picks "Profile1",
''' creates the local files folder under a fresh data directory and saves "Profile1" back.
''' </summary>
Public Class StartupTests
    <Fact>
    Public Sub StartupMakesTheProfileFolderAndSavesTheProfile()
        ' A random folder means no earlier run's files exist.
        Dim data = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", data) ' LocalApplicationData under Mono
        Dim settings = GaldeLio.AudioMonitor6.My.Settings
        settings.LastProfile = "Other"
        settings.Save()

        Assert.Equal(AudioMonitorApplicationShared.ExitCodesEnum.Ok, AudioMonitorApplicationShared.StartupAudioMonitor())
        Assert.Equal("Profile1", AudioMonitorApplicationShared.ProfileName)
        Assert.StartsWith(data, AudioMonitorApplicationShared.LocalFilesPath)
        Assert.True(Directory.Exists(AudioMonitorApplicationShared.LocalFilesPath))
        ' Reload rereads stored settings, so the next check sees what startup saved.
        settings.Reload()
        Assert.Equal("Profile1", settings.LastProfile)
    End Sub
End Class
