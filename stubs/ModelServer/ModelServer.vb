' Stand-in for the language-model server (OpenAI-compatible HTTP API) that the profiles in
' LMASPI.INI point at. A plain program for this repository, on this machine only (HttpListener);
' every answer is computed from the request, and every request is written to the console:
'   POST .../chat/completions      answer built from the last user message; "stream": true gives SSE
'                                  ("data: {chunk}" events, then "data: [DONE]")
'   POST .../audio/transcriptions  multipart upload of a WAV file: tones made by .../audio/speech are
'                                  read back as their text, other audio is described by its length
'                                  and level
'   POST .../audio/speech          audio from the input text, one tone per character
'                                  (response_format "pcm": 24 kHz 16-bit mono, or "wav")
' Start: mono ModelServer.exe 127.0.0.1:PORT
' In-process: Dim server As New ModelServer("127.0.0.1:PORT") : server.Start() : ... : server.Stop()
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports NAudio.Wave
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module ModelServerProgram
    Public Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("Aufruf: mono ModelServer.exe 127.0.0.1:PORT")
            Return 2
        End If
        Dim server As New ModelServer(args(0))
        server.Start()
        Console.WriteLine("ModelServer bereit: " & server.BaseAddress)
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function
End Module

Public Class ModelServer
    Implements IDisposable

    Private ReadOnly _prefix As String
    Private ReadOnly _requests As New List(Of String)()
    Private _listener As HttpListener
    Private _loop As Thread

    ''' <param name="address">"127.0.0.1:PORT" (or a full http:// prefix)</param>
    Public Sub New(address As String)
        Dim value = If(address, String.Empty).Trim()
        If Not value.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then value = "http://" & value
        _prefix = value.TrimEnd("/"c) & "/"
    End Sub

    ''' <summary>Base address for the profiles' Endpoint, e.g. http://127.0.0.1:PORT/v1</summary>
    Public ReadOnly Property BaseAddress As String
        Get
            Return _prefix & "v1"
        End Get
    End Property

    ''' <summary>The request lines written to the console so far.</summary>
    Public ReadOnly Property Requests As String()
        Get
            SyncLock _requests
                Return _requests.ToArray()
            End SyncLock
        End Get
    End Property

    Public Sub Start()
        _listener = New HttpListener()
        _listener.Prefixes.Add(_prefix)
        _listener.Start()
        Dim listener = _listener
        _loop = New Thread(Sub()
                               While listener.IsListening
                                   Dim context As HttpListenerContext
                                   Try
                                       context = listener.GetContext()
                                   Catch
                                       Exit While
                                   End Try
                                   ThreadPool.QueueUserWorkItem(Sub() Handle(context))
                               End While
                           End Sub) With {.IsBackground = True, .Name = "ModelServer"}
        _loop.Start()
    End Sub

    Public Sub [Stop]()
        If _listener Is Nothing Then Return
        Try
            _listener.Close()
        Catch
        End Try
        _listener = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    Private Sub Log(line As String)
        SyncLock _requests
            _requests.Add(line)
            Console.WriteLine("[ModelServer] " & line)
        End SyncLock
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Dim request = context.Request
        Dim path = request.Url.AbsolutePath.TrimEnd("/"c)
        Try
            Dim body As Byte()
            Using buffer As New MemoryStream()
                request.InputStream.CopyTo(buffer)
                body = buffer.ToArray()
            End Using
            ' The key is only noted in the log. A request without an Authorization header is
            ' answered like any other, where the OpenAI API refuses it with status 401.
            Dim auth = If(String.IsNullOrEmpty(request.Headers("Authorization")), "ohne Schlüssel", "mit Schlüssel")
            Dim head = request.HttpMethod & " " & path & " (" & body.Length.ToString(CultureInfo.InvariantCulture) & " Bytes, " & auth & ")"
            If request.HttpMethod <> "POST" Then
                Log(head)
                WriteError(context, 405, "Nur POST wird beantwortet.")
            ElseIf path.EndsWith("/chat/completions", StringComparison.OrdinalIgnoreCase) Then
                Chat(context, body, head)
            ElseIf path.EndsWith("/audio/transcriptions", StringComparison.OrdinalIgnoreCase) Then
                Transcribe(context, body, head)
            ElseIf path.EndsWith("/audio/speech", StringComparison.OrdinalIgnoreCase) Then
                Speech(context, body, head)
            Else
                Log(head)
                WriteError(context, 404, "Unbekannter Pfad: " & path)
            End If
        Catch ex As Exception
            Log("Fehler bei " & path & ": " & ex.Message)
            Try
                WriteError(context, 400, ex.Message)
            Catch
            End Try
        End Try
    End Sub

    ' ---- chat ----

    Private Sub Chat(context As HttpListenerContext, body As Byte(), head As String)
        Dim root = JObject.Parse(Encoding.UTF8.GetString(body))
        ' The model name is echoed back unchecked, so any name gets an answer, where the OpenAI
        ' API rejects a model it does not know.
        Dim model = CStr(root("model"))
        Dim messages = TryCast(root("messages"), JArray)
        Dim lastUser = If(messages Is Nothing, Nothing, messages.LastOrDefault(Function(item) CStr(item("role")) = "user"))
        Dim stream = root("stream") IsNot Nothing AndAlso root("stream").Type = JTokenType.Boolean AndAlso CBool(root("stream"))
        Log(head & " model=" & model & If(stream, " stream", String.Empty) & " user=" & Shorten(If(lastUser Is Nothing, "", ContentText(lastUser("content")))))
        ' A request without a user message is refused here with 400, whereas the OpenAI API also
        ' answers conversations made only of other roles.
        If lastUser Is Nothing Then
            WriteError(context, 400, "Die Anfrage enthält keine Benutzernachricht (messages, role=user).")
            Return
        End If

        Dim prompt = ContentText(lastUser("content"))
        Dim answer = "Antwort von " & model & " auf " & CountWords(prompt).ToString(CultureInfo.InvariantCulture) & " Wörter: " & prompt
        ' prompt_tokens and completion_tokens count whitespace-separated words, not the tokens of
        ' a model's tokenizer as in the OpenAI API. For example, a system message "Sei kurz" plus
        ' a user message "Hallo Welt" gives 4 prompt tokens.
        Dim promptTokens = messages.Sum(Function(item) CountWords(ContentText(item("content"))))
        Dim count = If(root("n") IsNot Nothing AndAlso root("n").Type = JTokenType.Integer, Math.Max(1, CInt(root("n"))), 1)
        Dim id = "chatcmpl-" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim created = CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds)

        ' Streaming always gives a single choice with index 0, whatever n asks for, where the
        ' OpenAI API streams deltas for every requested choice.
        If stream Then
            Dim response = context.Response
            response.StatusCode = 200
            response.ContentType = "text/event-stream; charset=utf-8"
            response.SendChunked = True
            Dim output = response.OutputStream
            Dim pieces = Regex.Matches(answer, "\S+\s*|\s+").Cast(Of Match)().Select(Function(item) item.Value).ToList()
            For index = 0 To pieces.Count - 1
                Dim delta As New JObject(New JProperty("content", pieces(index)))
                If index = 0 Then delta.AddFirst(New JProperty("role", "assistant"))
                WriteEvent(output, Chunk(id, created, model, delta, Nothing).ToString(Formatting.None))
            Next
            Dim last = Chunk(id, created, model, New JObject(), "stop")
            ' Usage rides on the finishing chunk of every stream, regardless of stream_options.
            ' The OpenAI API sends usage only when include_usage is asked for, and then in an
            ' extra chunk with an empty choices list.
            last("usage") = Usage(promptTokens, CountWords(answer))
            WriteEvent(output, last.ToString(Formatting.None))
            WriteEvent(output, "[DONE]")
            output.Close()
            Return
        End If

        Dim choices As New JArray()
        For index = 0 To count - 1
            choices.Add(New JObject(
                New JProperty("index", index),
                New JProperty("message", New JObject(New JProperty("role", "assistant"),
                                                     New JProperty("content", answer & If(count > 1, " [Variante " & (index + 1).ToString(CultureInfo.InvariantCulture) & "]", String.Empty)))),
                New JProperty("finish_reason", "stop")))
        Next
        WriteJson(context, 200, New JObject(
            New JProperty("id", id),
            New JProperty("object", "chat.completion"),
            New JProperty("created", created),
            New JProperty("model", model),
            New JProperty("choices", choices),
            New JProperty("usage", Usage(promptTokens, CountWords(answer) * count))))
    End Sub

    Private Shared Function Chunk(id As String, created As Long, model As String, delta As JObject, finishReason As String) As JObject
        Return New JObject(
            New JProperty("id", id),
            New JProperty("object", "chat.completion.chunk"),
            New JProperty("created", created),
            New JProperty("model", model),
            New JProperty("choices", New JArray(New JObject(
                New JProperty("index", 0),
                New JProperty("delta", delta),
                New JProperty("finish_reason", If(finishReason Is Nothing, JValue.CreateNull(), New JValue(finishReason)))))))
    End Function

    Private Shared Sub WriteEvent(output As Stream, data As String)
        Dim bytes = Encoding.UTF8.GetBytes("data: " & data & vbLf & vbLf)
        output.Write(bytes, 0, bytes.Length)
        output.Flush()
    End Sub

    Private Shared Function Usage(promptTokens As Integer, completionTokens As Integer) As JObject
        Return New JObject(New JProperty("prompt_tokens", promptTokens),
                           New JProperty("completion_tokens", completionTokens),
                           New JProperty("total_tokens", promptTokens + completionTokens))
    End Function

    ''' <summary>Text of a message content: a string, or the text parts of a content-part list.</summary>
    Private Shared Function ContentText(content As JToken) As String
        If content Is Nothing OrElse content.Type = JTokenType.Null Then Return String.Empty
        If content.Type <> JTokenType.Array Then Return content.ToString()
        Dim parts As New List(Of String)()
        For Each part In content
            If part.Type = JTokenType.String Then
                parts.Add(part.ToString())
            ElseIf part("text") IsNot Nothing Then
                parts.Add(CStr(part("text")))
            Else
                parts.Add("[Anhang: " & CStr(part("type")) & "]")
            End If
        Next
        Return String.Join(vbLf, parts)
    End Function

    Private Shared Function CountWords(text As String) As Integer
        Return Regex.Matches(If(text, String.Empty), "\S+").Count
    End Function

    Private Shared Function Shorten(text As String) As String
        Dim singleLine = Regex.Replace(If(text, String.Empty), "\s+", " ").Trim()
        Return """" & If(singleLine.Length > 120, singleLine.Substring(0, 120) & "…", singleLine) & """"
    End Function

    ' ---- transcription ----

    Private Sub Transcribe(context As HttpListenerContext, body As Byte(), head As String)
        Dim fields = ReadMultipart(context.Request.ContentType, body)
        Dim model = FieldText(fields, "model")
        Dim language = FieldText(fields, "language")
        Dim file As Byte() = Nothing
        If Not fields.TryGetValue("file", file) Then
            Log(head & " model=" & model & " ohne Datei")
            WriteError(context, 400, "Die Anfrage enthält kein Feld ""file"".")
            Return
        End If

        Dim samples As Single() = Nothing
        Dim rate As Integer
        ' Only WAV data that NAudio reads is accepted. Formats the OpenAI API takes, such as mp3,
        ' m4a or webm, are refused here with 400.
        If Not ReadWave(file, samples, rate) Then
            Log(head & " model=" & model & " Datei ist keine lesbare WAV-Datei (" & file.Length.ToString(CultureInfo.InvariantCulture) & " Bytes)")
            WriteError(context, 400, "Die Datei ist keine lesbare PCM-WAV-Datei.")
            Return
        End If

        Dim seconds = samples.Length / CDbl(rate)
        Dim text = ToneCode.Decode(samples, rate)
        If String.IsNullOrEmpty(text) Then text = Describe(samples, seconds)
        Log(head & " model=" & model & " language=" & language & " Audio " & seconds.ToString("0.00", CultureInfo.InvariantCulture) & " s -> " & Shorten(text))

        ' Only "text" gives plain text. Any other response_format, srt and vtt included, gets the
        ' JSON answer here.
        If FieldText(fields, "response_format").Equals("text", StringComparison.OrdinalIgnoreCase) Then
            WriteBytes(context, 200, "text/plain; charset=utf-8", Encoding.UTF8.GetBytes(text))
            Return
        End If
        Dim audioTokens = CInt(Math.Ceiling(seconds))
        ' language echoes the request's field (empty when none was sent) instead of a detected
        ' language. language and duration appear in every JSON answer here, not only in
        ' verbose_json as with the OpenAI API.
        WriteJson(context, 200, New JObject(
            New JProperty("text", text),
            New JProperty("language", language),
            New JProperty("duration", Math.Round(seconds, 3)),
            New JProperty("usage", Usage(audioTokens, CountWords(text)))))
    End Sub

    Private Shared Function Describe(samples As Single(), seconds As Double) As String
        Dim german = CultureInfo.GetCultureInfo("de-DE")
        Dim peak = If(samples.Length = 0, 0.0F, samples.Max(Function(value) Math.Abs(value)))
        If peak < 0.01F Then Return "Stille, " & seconds.ToString("0.0", german) & " Sekunden."
        Dim rms = Math.Sqrt(samples.Average(Function(value) CDbl(value) * value))
        Return "Aufnahme von " & seconds.ToString("0.0", german) & " Sekunden, mittlerer Pegel " &
               (rms * 100).ToString("0", german) & " Prozent."
    End Function

    Private Shared Function FieldText(fields As Dictionary(Of String, Byte()), name As String) As String
        Dim value As Byte() = Nothing
        Return If(fields.TryGetValue(name, value), Encoding.UTF8.GetString(value).Trim(), String.Empty)
    End Function

    ''' <summary>Fields of a multipart/form-data body by name (the file part's bytes under its name).</summary>
    Private Shared Function ReadMultipart(contentType As String, body As Byte()) As Dictionary(Of String, Byte())
        Dim fields As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
        Dim boundaryMatch = Regex.Match(If(contentType, String.Empty), "boundary=""?([^"";]+)""?", RegexOptions.IgnoreCase)
        If Not boundaryMatch.Success Then Throw New InvalidDataException("multipart/form-data mit boundary erwartet.")
        Dim delimiter = Encoding.ASCII.GetBytes("--" & boundaryMatch.Groups(1).Value)
        Dim position = IndexOf(body, delimiter, 0)
        While position >= 0
            Dim partStart = position + delimiter.Length
            If partStart + 1 < body.Length AndAlso body(partStart) = AscW("-"c) AndAlso body(partStart + 1) = AscW("-"c) Then Exit While
            Dim nextDelimiter = IndexOf(body, delimiter, partStart)
            If nextDelimiter < 0 Then Exit While
            Dim headerEnd = IndexOf(body, Encoding.ASCII.GetBytes(vbCrLf & vbCrLf), partStart)
            If headerEnd > 0 AndAlso headerEnd < nextDelimiter Then
                Dim headers = Encoding.UTF8.GetString(body, partStart, headerEnd - partStart)
                Dim nameMatch = Regex.Match(headers, "(?:^|;)\s*name=""?([^"";\r\n]+)""?", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                Dim dataStart = headerEnd + 4
                Dim dataLength = Math.Max(0, nextDelimiter - 2 - dataStart)
                If nameMatch.Success Then
                    Dim data = New Byte(dataLength - 1) {}
                    Buffer.BlockCopy(body, dataStart, data, 0, dataLength)
                    fields(nameMatch.Groups(1).Value) = data
                End If
            End If
            position = nextDelimiter
        End While
        Return fields
    End Function

    Private Shared Function IndexOf(data As Byte(), pattern As Byte(), start As Integer) As Integer
        For index = start To data.Length - pattern.Length
            Dim found = True
            For offset = 0 To pattern.Length - 1
                If data(index + offset) <> pattern(offset) Then
                    found = False
                    Exit For
                End If
            Next
            If found Then Return index
        Next
        Return -1
    End Function

    ''' <summary>Reads PCM (8/16/24/32 bit) or 32-bit float WAV data (NAudio), mixed to mono, as -1..1.</summary>
    Private Shared Function ReadWave(file As Byte(), ByRef samples As Single(), ByRef rate As Integer) As Boolean
        Try
            Using reader As New WaveFileReader(New MemoryStream(file))
                Dim provider = reader.ToSampleProvider()
                Dim channels = provider.WaveFormat.Channels
                Dim all As New List(Of Single)()
                Dim buffer = New Single(provider.WaveFormat.SampleRate * channels - 1) {}
                Dim count = provider.Read(buffer, 0, buffer.Length)
                While count > 0
                    all.AddRange(buffer.Take(count))
                    count = provider.Read(buffer, 0, buffer.Length)
                End While
                samples = Enumerable.Range(0, all.Count \ channels).Select(Function(frame) Enumerable.Range(0, channels).Sum(Function(channel) all(frame * channels + channel)) / channels).ToArray()
                rate = provider.WaveFormat.SampleRate
                Return True
            End Using
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is EndOfStreamException
            Return False
        End Try
    End Function

    ' ---- speech ----

    Private Sub Speech(context As HttpListenerContext, body As Byte(), head As String)
        Dim root = JObject.Parse(Encoding.UTF8.GetString(body))
        Dim input = CStr(root("input"))
        ' Without response_format this stub answers with WAV, and mp3, opus, aac and flac are
        ' refused, whereas the OpenAI API defaults to mp3. voice, model and speed never change the
        ' sound.
        Dim format = If(CStr(root("response_format")), "wav").Trim().ToLowerInvariant()
        Log(head & " model=" & CStr(root("model")) & " voice=" & CStr(root("voice")) & " format=" & format & " input=" & Shorten(input))
        If String.IsNullOrWhiteSpace(input) Then
            WriteError(context, 400, "Das Feld ""input"" fehlt oder ist leer.")
            Return
        End If
        Dim pcm = ToneCode.Encode(input)
        Select Case format
            Case "pcm"
                WriteBytes(context, 200, "audio/pcm", pcm)
            Case "wav"
                WriteBytes(context, 200, "audio/wav", ToneCode.WaveFile(pcm))
            Case Else
                WriteError(context, 400, "response_format """ & format & """ wird nicht unterstützt (pcm, wav).")
        End Select
    End Sub

    ' ---- answers ----

    Private Shared Sub WriteJson(context As HttpListenerContext, status As Integer, value As JObject)
        WriteBytes(context, status, "application/json; charset=utf-8", Encoding.UTF8.GetBytes(value.ToString(Formatting.None)))
    End Sub

    Private Shared Sub WriteError(context As HttpListenerContext, status As Integer, message As String)
        WriteJson(context, status, New JObject(New JProperty("error", New JObject(
            New JProperty("message", message),
            New JProperty("type", "invalid_request_error")))))
    End Sub

    Private Shared Sub WriteBytes(context As HttpListenerContext, status As Integer, contentType As String, data As Byte())
        Dim response = context.Response
        response.StatusCode = status
        response.ContentType = contentType
        response.ContentLength64 = data.Length
        response.OutputStream.Write(data, 0, data.Length)
        response.OutputStream.Close()
    End Sub
End Class

''' <summary>
''' The stand-in's "voice": each character is a 60 ms tone (400 Hz + 25 Hz per place in the
''' alphabet) followed by 20 ms of silence, so that a transcription can read the text back.
''' </summary>
Friend Module ToneCode
    Public Const SampleRate As Integer = 24000
    Private Const BaseFrequency As Double = 400
    Private Const Spacing As Double = 25
    Private ReadOnly Alphabet As String = " " & New String(Enumerable.Range(33, 94).Select(Function(code) ChrW(code)).ToArray()) & "ÄÖÜäöüß"

    ''' <summary>16-bit mono PCM at 24 kHz.</summary>
    Public Function Encode(text As String) As Byte()
        Dim toneLength = SampleRate * 60 \ 1000, gapLength = SampleRate * 20 \ 1000, edge = SampleRate * 100 \ 1000
        Dim fade = SampleRate * 3 \ 1000
        Dim samples As New List(Of Short)(New Short(edge - 1) {})
        For Each character In text.Trim()
            Dim place = Alphabet.IndexOf(If(Char.IsWhiteSpace(character), " "c, character))
            If place < 0 Then place = Alphabet.IndexOf("?"c)
            Dim frequency = BaseFrequency + Spacing * place
            For index = 0 To toneLength - 1
                Dim envelope = Math.Min(1.0, Math.Min(index, toneLength - 1 - index) / CDbl(fade))
                samples.Add(CShort(0.25 * envelope * 32767 * Math.Sin(2 * Math.PI * frequency * index / SampleRate)))
            Next
            samples.AddRange(New Short(gapLength - 1) {})
        Next
        samples.AddRange(New Short(edge - 1) {})
        Dim bytes = New Byte(samples.Count * 2 - 1) {}
        Buffer.BlockCopy(samples.ToArray(), 0, bytes, 0, bytes.Length)
        Return bytes
    End Function

    Public Function WaveFile(pcm As Byte()) As Byte()
        Dim stream As New MemoryStream()
        Using writer As New WaveFileWriter(stream, New WaveFormat(SampleRate, 16, 1))
            writer.Write(pcm, 0, pcm.Length)
        End Using
        Return stream.ToArray()
    End Function

    ''' <summary>The text of a tone sequence, or Nothing when the audio is anything else.</summary>
    Public Function Decode(samples As Single(), rate As Integer) As String
        If samples.Length = 0 Then Return Nothing
        Dim peak = samples.Max(Function(value) Math.Abs(value))
        If peak < 0.02F Then Return Nothing
        Dim threshold = 0.2F * peak
        Dim block = Math.Max(1, rate * 2 \ 1000)
        Dim result As New StringBuilder()
        Dim segmentStart = -1
        For blockStart = 0 To samples.Length Step block
            Dim blockEnd = Math.Min(samples.Length, blockStart + block)
            Dim active = False
            For index = blockStart To blockEnd - 1
                If Math.Abs(samples(index)) > threshold Then
                    active = True
                    Exit For
                End If
            Next
            If active AndAlso segmentStart < 0 Then segmentStart = blockStart
            If Not active AndAlso segmentStart >= 0 Then
                Dim length = blockStart - segmentStart
                If length >= rate * 25 \ 1000 Then
                    Dim place = TonePlace(samples, segmentStart + length \ 10, blockStart - length \ 10, rate)
                    If place < 0 Then Return Nothing
                    result.Append(Alphabet(place))
                ElseIf length >= rate * 5 \ 1000 Then
                    Return Nothing
                End If
                segmentStart = -1
            End If
        Next
        If segmentStart >= 0 Then Return Nothing
        Return If(result.Length = 0, Nothing, result.ToString().Trim())
    End Function

    ''' <summary>Place in the alphabet of a pure tone between two sample positions, else -1.</summary>
    Private Function TonePlace(samples As Single(), first As Integer, last As Integer, rate As Integer) As Integer
        Dim crossings As New List(Of Double)()
        For index = Math.Max(1, first) To last - 1
            If samples(index - 1) < 0 AndAlso samples(index) >= 0 Then
                crossings.Add(index - 1 + (-samples(index - 1)) / (samples(index) - samples(index - 1)))
            End If
        Next
        If crossings.Count < 4 Then Return -1
        Dim periods = Enumerable.Range(1, crossings.Count - 1).Select(Function(index) crossings(index) - crossings(index - 1)).ToList()
        Dim meanPeriod = periods.Average()
        If periods.Any(Function(period) Math.Abs(period - meanPeriod) > 0.15 * meanPeriod) Then Return -1
        Dim frequency = rate / meanPeriod
        Dim place = CInt(Math.Round((frequency - BaseFrequency) / Spacing))
        If place < 0 OrElse place >= Alphabet.Length OrElse Math.Abs(frequency - (BaseFrequency + Spacing * place)) > 8 Then Return -1
        Return place
    End Function
End Module
