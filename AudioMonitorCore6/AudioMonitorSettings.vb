''' <summary>
''' The settings of one monitor, kept as &lt;AudioMonitorSettings&gt; with &lt;Source Type Address/&gt;,
''' &lt;Silence ThresholdDb Seconds/&gt;, &lt;OnSilenceStart Application Arguments Url/&gt; and &lt;OnSilenceEnd …/&gt;.
''' </summary>
Public Class AudioMonitorSettings
    Public Property Source As New AudioMonitorSource
    ''' <summary>A block whose peak, in dBFS, is under this level is quiet.</summary>
    Public Property SilenceThresholdDb As Double = -50
    ''' <summary>Seconds of audio that stay quiet before silence starts.</summary>
    Public Property SilenceSeconds As Double = 10
    Public Property ApplicationOnSilenceStart As New AudioMonitorProgram
    Public Property ApplicationOnSilenceEnd As New AudioMonitorProgram
    Public Property UrlOnSilenceStart As String = ""
    Public Property UrlOnSilenceEnd As String = ""

    ''' <summary>The settings as XML; without includeEmpty, empty values are left out.</summary>
    Public Function GetXml(includeEmpty As Boolean) As XElement
        Dim x = <AudioMonitorSettings>
                    <Source Type=<%= Source.SourceType.ToString %> Address=<%= Source.Address %>/>
                    <Silence ThresholdDb=<%= SilenceThresholdDb %> Seconds=<%= SilenceSeconds %>/>
                    <OnSilenceStart Application=<%= ApplicationOnSilenceStart.Filename %> Arguments=<%= ApplicationOnSilenceStart.Arguments %> Url=<%= UrlOnSilenceStart %>/>
                    <OnSilenceEnd Application=<%= ApplicationOnSilenceEnd.Filename %> Arguments=<%= ApplicationOnSilenceEnd.Arguments %> Url=<%= UrlOnSilenceEnd %>/>
                </AudioMonitorSettings>
        If Not includeEmpty Then x.Descendants.Attributes.Where(Function(a) a.Value = "").Remove()
        Return x
    End Function

    ''' <summary>Takes the settings from XML; False, with nothing changed, when they cannot be used.</summary>
    Public Function SetXml(x As XElement) As Boolean
        Dim src = x?.Element("Source"), silence = x?.Element("Silence"), type As AudioMonitorSource.SourceTypeEnum
        If src Is Nothing OrElse x.Name <> "AudioMonitorSettings" OrElse Not [Enum].TryParse(src.@Type, type) OrElse
            Not [Enum].IsDefined(GetType(AudioMonitorSource.SourceTypeEnum), type) Then Return False
        Dim address = If(src.@Address, "")
        Select Case type
            Case AudioMonitorSource.SourceTypeEnum.sourcetype_remotetcp, AudioMonitorSource.SourceTypeEnum.sourcetype_stream
                If address = "" Then Return False
            Case AudioMonitorSource.SourceTypeEnum.sourcetype_linein
                If Not Integer.TryParse(address, 0) Then Return False
        End Select
        Dim threshold, seconds As Double
        Try
            threshold = If(CType(silence?.Attribute("ThresholdDb"), Double?), SilenceThresholdDb)
            seconds = If(CType(silence?.Attribute("Seconds"), Double?), SilenceSeconds)
        Catch ex As FormatException
            Return False
        End Try
        Source = New AudioMonitorSource With {.SourceType = type, .Address = address}
        SilenceThresholdDb = threshold
        SilenceSeconds = seconds
        ApplicationOnSilenceStart = ReadProgram(x.Element("OnSilenceStart"))
        ApplicationOnSilenceEnd = ReadProgram(x.Element("OnSilenceEnd"))
        UrlOnSilenceStart = If(x.<OnSilenceStart>.@Url, "")
        UrlOnSilenceEnd = If(x.<OnSilenceEnd>.@Url, "")
        Return True
    End Function

    Private Shared Function ReadProgram(x As XElement) As AudioMonitorProgram
        Return New AudioMonitorProgram With {.Filename = If(x?.@Application, ""), .Arguments = If(x?.@Arguments, "")}
    End Function
End Class

''' <summary>Where the audio comes from; Address is a device number, host:port or URL, as the type needs.</summary>
Public Class AudioMonitorSource
    Public Enum SourceTypeEnum
        sourcetype_linein
        sourcetype_remotetcp
        sourcetype_loopbackcapture
        sourcetype_stream
    End Enum

    Public Property SourceType As SourceTypeEnum
    Public Property Address As String = "0"
End Class

''' <summary>A program started when silence starts or ends.</summary>
Public Class AudioMonitorProgram
    Public Property Filename As String = ""
    Public Property Arguments As String = ""

    ''' <summary>Starts the program with its arguments when one is set; a failure is reported.</summary>
    Public Async Function ExecuteAsync(silent As Boolean) As Task
        If Filename = "" Then Return
        Try
            Await Task.Run(Sub() Process.Start(Filename, Arguments)?.Dispose())
        Catch ex As Exception
            ___BRDebug.ReportError($"starting '{Filename}'", ex, silent, False)
        End Try
    End Function
End Class
