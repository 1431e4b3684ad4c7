' Stand-in for the microphone: NAudio's WaveInEvent needs winmm, which Mono does not have.
' A plain device: StartRecording delivers, in real time and in the caller's WaveFormat, the samples
' of the WAV file named by the environment variable AI_MICROPHONE_WAV (converted with NAudio's
' managed sample providers), then silence; with no file named, silence only. Buffers arrive through
' DataAvailable every 100 ms on the recording thread; StopRecording ends the capture and raises
' RecordingStopped on the creator's synchronization context, as NAudio's WaveInEvent does.
' Linked as source into the projects whose recording code writes "New WaveInEvent" under
' "Imports NAudio.Wave": a class of this name in the project's own namespace binds first.
Imports System.Diagnostics
Imports System.Threading
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Friend Class WaveInEvent
    Implements IWaveIn

    Public Const SourceVariable As String = "AI_MICROPHONE_WAV"

    Private ReadOnly _context As SynchronizationContext = SynchronizationContext.Current
    Private _thread As Thread
    Private _stopRequested As Boolean
    Private _reader As IDisposable

    Public Event DataAvailable As EventHandler(Of WaveInEventArgs) Implements IWaveIn.DataAvailable
    Public Event RecordingStopped As EventHandler(Of StoppedEventArgs) Implements IWaveIn.RecordingStopped

    Public Property WaveFormat As WaveFormat = New WaveFormat(8000, 16, 1) Implements IWaveIn.WaveFormat

    Public Sub StartRecording() Implements IWaveIn.StartRecording
        If _thread IsNot Nothing Then Throw New InvalidOperationException("Already recording")
        Dim format = WaveFormat
        Dim source = OpenSource(format)
        _stopRequested = False
        _thread = New Thread(Sub() Record(format, source)) With {.IsBackground = True, .Name = "Microphone stand-in"}
        _thread.Start()
    End Sub

    Public Sub StopRecording() Implements IWaveIn.StopRecording
        _stopRequested = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _stopRequested = True
        Dim thread = _thread
        If thread IsNot Nothing AndAlso thread IsNot System.Threading.Thread.CurrentThread Then thread.Join(1000)
    End Sub

    ''' <summary>The named WAV file in the recording format, or Nothing for silence.</summary>
    Private Function OpenSource(format As WaveFormat) As IWaveProvider
        Dim path = Environment.GetEnvironmentVariable(SourceVariable)
        If String.IsNullOrWhiteSpace(path) Then Return Nothing
        Dim reader = New WaveFileReader(path)
        _reader = reader
        Dim samples As ISampleProvider = reader.ToSampleProvider()
        If samples.WaveFormat.Channels = 2 AndAlso format.Channels = 1 Then samples = New StereoToMonoSampleProvider(samples)
        If samples.WaveFormat.Channels = 1 AndAlso format.Channels = 2 Then samples = New MonoToStereoSampleProvider(samples)
        If samples.WaveFormat.SampleRate <> format.SampleRate Then samples = New WdlResamplingSampleProvider(samples, format.SampleRate)
        If format.Encoding = WaveFormatEncoding.IeeeFloat Then Return New SampleToWaveProvider(samples)
        If format.BitsPerSample = 24 Then Return New SampleToWaveProvider24(samples)
        Return New SampleToWaveProvider16(samples)
    End Function

    Private Sub Record(format As WaveFormat, source As IWaveProvider)
        Dim failure As Exception = Nothing
        Try
            Dim length = format.AverageBytesPerSecond \ 10
            length -= length Mod format.BlockAlign
            Dim clock = Stopwatch.StartNew()
            Dim delivered As Long = 0
            Do
                Do While Not _stopRequested AndAlso clock.ElapsedMilliseconds < (delivered + 1) * 100
                    Thread.Sleep(5)
                Loop
                If _stopRequested Then Exit Do
                Dim buffer = New Byte(length - 1) {}
                Dim filled = 0
                If source IsNot Nothing Then
                    Do While filled < length
                        Dim read = source.Read(buffer, filled, length - filled)
                        If read <= 0 Then
                            source = Nothing
                            Exit Do
                        End If
                        filled += read
                    Loop
                End If
                RaiseEvent DataAvailable(Me, New WaveInEventArgs(buffer, length))
                delivered += 1
            Loop
        Catch ex As Exception
            failure = ex
        Finally
            If _reader IsNot Nothing Then _reader.Dispose()
            _reader = Nothing
            _thread = Nothing
        End Try
        Dim stopped = New StoppedEventArgs(failure)
        If _context Is Nothing Then
            RaiseEvent RecordingStopped(Me, stopped)
        Else
            _context.Post(Sub(state) RaiseEvent RecordingStopped(Me, stopped), Nothing)
        End If
    End Sub
End Class
