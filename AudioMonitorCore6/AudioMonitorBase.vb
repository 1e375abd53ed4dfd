Imports System.Net.Sockets

''' <summary>
''' Watches one source for silence from the moment it is made. A block's level is its peak in dBFS; silence
''' starts once the level has stayed under the threshold for the set seconds of audio, and ends at the first
''' block at or over it.
''' </summary>
Public MustInherit Class AudioMonitorBase
    Public Class SilentChangedEventArgs
        Inherits EventArgs

        Public Sub New(isSilent As Boolean)
            Me.IsSilent = isSilent
        End Sub

        Public ReadOnly Property IsSilent As Boolean
    End Class

    Public Event IsSilentChanged(sender As AudioMonitorBase, e As SilentChangedEventArgs)

    Public ReadOnly Property Settings As AudioMonitorSettings
    Public ReadOnly Property IsSilent As Boolean

    Private _quietSeconds As Double
    Private _capture As IWaveIn
    Private _reader As Stream
    Private _stopping As Boolean

    Protected Sub New(settings As AudioMonitorSettings)
        Me.Settings = settings
        Log($"{Me.GetType().Name} started on '{settings.Source.Address}'")
    End Sub

    ''' <summary>For sources that push blocks: line in and loopback capture.</summary>
    Protected Sub StartCapture(capture As IWaveIn)
        _capture = capture
        AddHandler capture.DataAvailable, Sub(s, e) ProcessBlock(e.Buffer, e.BytesRecorded, capture.WaveFormat)
        capture.StartRecording()
    End Sub

    ''' <summary>For sources that are read: remote TCP and stream. Blocks of a tenth of a second, until the end.</summary>
    Protected Sub StartReading(reader As Stream, format As WaveFormat)
        _reader = reader
        Task.Run(
            Sub()
                Dim buffer(format.AverageBytesPerSecond \ 10 - 1) As Byte, count, n As Integer
                Try
                    Do
                        count = 0
                        Do
                            n = reader.Read(buffer, count, buffer.Length - count)
                            count += n
                        Loop While n > 0 AndAlso count < buffer.Length
                        ProcessBlock(buffer, count, format)
                    Loop While n > 0
                    Log("Source ended")
                Catch ex As Exception
                    If Not _stopping Then Log($"Source failed: {ex.Message}")
                End Try
            End Sub)
    End Sub

    ''' <summary>Peak level of 16-bit PCM or, at 32 bits, IEEE float samples; the length counts as audio time.</summary>
    Private Sub ProcessBlock(buffer As Byte(), count As Integer, format As WaveFormat)
        If _stopping Then Return
        Dim peak As Double, size = format.BitsPerSample \ 8
        For i = 0 To count - size Step size
            peak = Math.Max(peak, Math.Abs(If(size = 4, BitConverter.ToSingle(buffer, i), BitConverter.ToInt16(buffer, i) / 32768.0)))
        Next
        If 20 * Math.Log10(peak) >= Settings.SilenceThresholdDb Then
            _quietSeconds = 0
            If IsSilent Then SetSilent(False)
        Else
            _quietSeconds += count / format.AverageBytesPerSecond
            If Not IsSilent AndAlso _quietSeconds >= Settings.SilenceSeconds Then SetSilent(True)
        End If
    End Sub

    Private Sub SetSilent(value As Boolean)
        _IsSilent = value
        Log($"Silence {If(value, "started", "ended")}")
        RaiseEvent IsSilentChanged(Me, New SilentChangedEventArgs(value))
    End Sub

    ''' <summary>Stops the source at once and raises no more events; a read in progress ends with the stream.</summary>
    Public Function ShutdownAsync() As Task
        _stopping = True
        _capture?.StopRecording()
        _capture?.Dispose()
        _reader?.Dispose()
        Log($"{Me.GetType().Name} stopped")
        Return Task.CompletedTask
    End Function
End Class

''' <summary>A line in (wave in) device, by number.</summary>
Public Class AudioMonitorLineIn
    Inherits AudioMonitorBase

    Public Sub New(settings As AudioMonitorSettings)
        MyBase.New(settings)
        StartCapture(New WaveInEvent With {.DeviceNumber = CInt(settings.Source.Address), .WaveFormat = New WaveFormat(44100, 16, 1)})
    End Sub
End Class

''' <summary>What the default output device plays.</summary>
Public Class AudioMonitorLoopbackCapture
    Inherits AudioMonitorBase

    Public Sub New(settings As AudioMonitorSettings)
        MyBase.New(settings)
        StartCapture(New WasapiLoopbackCapture)
    End Sub
End Class

''' <summary>A stream or file at a URL, decoded by Media Foundation.</summary>
Public Class AudioMonitorStream
    Inherits AudioMonitorBase

    Public Sub New(settings As AudioMonitorSettings)
        MyBase.New(settings)
        Dim reader As New MediaFoundationReader(settings.Source.Address)
        StartReading(reader, reader.WaveFormat)
    End Sub
End Class

''' <summary>Raw 16-bit mono PCM at 44.1 kHz, little-endian, read from host:port.</summary>
Public Class AudioMonitorRemoteTCP
    Inherits AudioMonitorBase

    Public Sub New(settings As AudioMonitorSettings)
        MyBase.New(settings)
        Dim hostAndPort = settings.Source.Address.Split(":"c)
        StartReading(New TcpClient(hostAndPort(0), CInt(hostAndPort(1))).GetStream, New WaveFormat(44100, 16, 1))
    End Sub
End Class
