''' <summary>
''' Checks that AudioMonitorSettings reads back its own XML, and that unusable XML is refused with
''' nothing changed, by comparing whole GetXml(True) strings. The monitor test acts as the TCP
''' server: it listens on a free loopback port, the AudioMonitorRemoteTCP constructor connects to
''' it, and the test then writes tenth-second PCM blocks and waits for the silence events they
''' cause. The last test starts a program named touch, so it needs one by that name on the path.
''' </summary>
Public Class AudioMonitorSettingsTests
    <Fact>
    Public Sub SettingsAreReadBackFromTheirXml()
        Dim written As New AudioMonitorSettings With {.SilenceThresholdDb = -42.5, .SilenceSeconds = 3, .UrlOnSilenceEnd = "http://localhost/end"}
        written.Source.SourceType = AudioMonitorSource.SourceTypeEnum.sourcetype_remotetcp
        written.Source.Address = "localhost:9000"
        written.ApplicationOnSilenceStart.Filename = "notify.exe"
        written.ApplicationOnSilenceStart.Arguments = "/start"

        Dim read As New AudioMonitorSettings
        Assert.True(read.SetXml(XElement.Parse(written.GetXml(True).ToString)))
        Assert.Equal(AudioMonitorSource.SourceTypeEnum.sourcetype_remotetcp, read.Source.SourceType)
        Assert.Equal(-42.5, read.SilenceThresholdDb)
        Assert.Equal("/start", read.ApplicationOnSilenceStart.Arguments)
        Assert.Equal(written.GetXml(True).ToString, read.GetXml(True).ToString)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("<Other><Source Type='sourcetype_linein' Address='0'/></Other>")>
    <InlineData("<AudioMonitorSettings/>")>
    <InlineData("<AudioMonitorSettings><Source Type='sourcetype_radio' Address='0'/></AudioMonitorSettings>")>
    <InlineData("<AudioMonitorSettings><Source Type='sourcetype_linein' Address='first'/></AudioMonitorSettings>")>
    <InlineData("<AudioMonitorSettings><Source Type='sourcetype_remotetcp'/></AudioMonitorSettings>")>
    <InlineData("<AudioMonitorSettings><Source Type='sourcetype_linein' Address='0'/><Silence ThresholdDb='loud'/></AudioMonitorSettings>")>
    Public Sub SettingsThatCannotBeUsedAreRefusedAndChangeNothing(xml As String)
        Dim settings As New AudioMonitorSettings
        ' Each case fails a different check in SetXml. An empty string gives Nothing. <Other> has
        ' the wrong root name, and <AudioMonitorSettings/> has no Source. 'sourcetype_radio' does
        ' not parse, 'first' is not a device number, and a missing remotetcp Address reads as "".
        ' 'loud' throws a FormatException on the conversion to Double.
        Assert.False(settings.SetXml(If(xml = "", Nothing, XElement.Parse(xml))))
        ' A fresh instance's XML is the baseline, so this fails if SetXml changed any property
        ' before it refused.
        Assert.Equal(New AudioMonitorSettings().GetXml(True).ToString, settings.GetXml(True).ToString)
    End Sub
End Class

Public Class AudioMonitorTests
    <Fact>
    Public Async Function RemoteTcpSilenceStartsAfterTheQuietSecondsAndEndsAtTheFirstLoudBlock() As Task
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim settings As New AudioMonitorSettings With {.SilenceSeconds = 1}
        settings.Source.SourceType = AudioMonitorSource.SourceTypeEnum.sourcetype_remotetcp
        settings.Source.Address = $"127.0.0.1:{CType(listener.LocalEndpoint, IPEndPoint).Port}"
        Dim changes As New List(Of Boolean), twoChanges As New TaskCompletionSource(Of Boolean)
        Dim monitor As New AudioMonitorRemoteTCP(settings)
        AddHandler monitor.IsSilentChanged,
            Sub(sender, e)
                changes.Add(e.IsSilent)
                If changes.Count = 2 Then twoChanges.SetResult(True)
            End Sub

        Using remote = listener.AcceptTcpClient(), stream = remote.GetStream()
            ' Tenths of a second at a peak of about -6 dBFS (loud) or -70 dBFS (quiet).
            For Each part In {(6, 10S), (2, 16000S), (6, 10S), (2, 16000S), (12, 10S), (2, 16000S)}
                Dim pcm = Enumerable.Repeat(BitConverter.GetBytes(part.Item2), part.Item1 * 4410).SelectMany(Function(b) b).ToArray
                stream.Write(pcm, 0, pcm.Length)
            Next
            ' If both changes do not arrive within ten seconds, WhenAny returns the delay task and
            ' Assert.Same fails.
            Assert.Same(twoChanges.Task, Await Task.WhenAny(twoChanges.Task, Task.Delay(10000)))
            ' The pause gives a stray third change time to reach the list before the final check.
            Await Task.Delay(300)
            Await monitor.ShutdownAsync()
            ' With the timeout, a connection the monitor left open fails the read after ten
            ' seconds instead of hanging the test.
            remote.ReceiveTimeout = 10000
            Assert.Equal(0, stream.Read(New Byte(0) {}, 0, 1)) ' the monitor closed its connection
        End Using
        listener.Stop()
        Assert.Equal({True, False}, changes)
    End Function

    <Fact>
    Public Async Function ExecuteAsyncStartsTheProgramWithItsArguments() As Task
        Dim made = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
        ' ExecuteAsync waits only for the process to start, not for it to exit, so the loop polls
        ' for the file for up to about ten seconds.
        Await New AudioMonitorProgram With {.Filename = "touch", .Arguments = made}.ExecuteAsync(True)
        For tries = 1 To 100
            If File.Exists(made) Then Exit For
            Await Task.Delay(100)
        Next
        Assert.True(File.Exists(made))
        ' A program that cannot be started is reported, not thrown.
        Await New AudioMonitorProgram With {.Filename = made & ".missing"}.ExecuteAsync(True)
    End Function
End Class
