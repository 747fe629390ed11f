Imports System.IO
Imports System.IO.Pipes
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports root.Fiscals.Accent.PF550

''' <summary>
''' Carries PF550 requests to FiscalHost, the helper process that owns the fiscal printer's serial
''' port, over a local named pipe (a Unix domain socket off Windows). One connection carries one
''' request: the client writes {"Protocol":1,"Command":…,"Request":{…}} as one line of UTF-8 JSON,
''' the host answers with one JSON object, a ReadResult, or {"Error":"…"} when it could not take
''' the request at all.
''' </summary>
Friend NotInheritable Class Pf550PipeTransport
    ''' <summary>
    ''' The pipe name comes from FISCALHOST_PIPE when set, else this. Off Windows .NET opens the
    ''' socket $TMPDIR/CoreFxPipe_&lt;name&gt;, or the name itself when it is an absolute path.
    ''' </summary>
    Friend Const DefaultPipeName As String = "FiscalHost"
    Friend Const PipeNameVariable As String = "FISCALHOST_PIPE"
    Private Const ProtocolVersion As Integer = 1
    Private Const ConnectTimeoutMilliseconds As Integer = 5000
    Private Const StartedHostTimeoutMilliseconds As Integer = 15000

    ''' <summary>
    ''' Only one caller at a time may start the host, so parallel requests do not start two.
    ''' </summary>
    Private Shared ReadOnly HostStartGate As New SemaphoreSlim(1, 1)

    Private Shared ReadOnly RequestSettings As New JsonSerializerSettings With {
        .Formatting = Formatting.None}
    Private Shared ReadOnly ReplySerializer As JsonSerializer = JsonSerializer.Create(New JsonSerializerSettings With {
        .DateParseHandling = DateParseHandling.None,
        .FloatParseHandling = FloatParseHandling.Decimal})

    Private ReadOnly _installationRoot As String
    Private ReadOnly _pipeName As String

    ''' <param name="installationRoot">Folder FiscalHost is installed in; the host is started from
    ''' there when its pipe is not open.</param>
    Public Sub New(installationRoot As String)
        _installationRoot = installationRoot
        Dim configured = Environment.GetEnvironmentVariable(PipeNameVariable)
        _pipeName = If(String.IsNullOrWhiteSpace(configured), DefaultPipeName, configured.Trim())
    End Sub

    Public Function ReadAsync(request As Pf550ReadRequest, token As CancellationToken) As Task(Of ReadResult)
        Return SendAsync("read", request, token)
    End Function

    Public Function ReceiptAsync(request As Pf550ReceiptRequest, token As CancellationToken) As Task(Of ReadResult)
        Return SendAsync("receipt", request, token)
    End Function

    Public Function ReportAsync(request As Pf550ReportRequest, token As CancellationToken) As Task(Of ReadResult)
        Return SendAsync("report", request, token)
    End Function

    Public Function PeripheralAsync(request As Pf550PeripheralRequest, token As CancellationToken) As Task(Of ReadResult)
        Return SendAsync("peripheral", request, token)
    End Function

    ''' <summary>
    ''' The device may take long (journal reads, printing), so only the connect has a timeout; the
    ''' wait for the reply ends with the token.
    ''' </summary>
    Private Async Function SendAsync(command As String, request As Object, token As CancellationToken) As Task(Of ReadResult)
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        Dim envelope = JsonConvert.SerializeObject(New With {
            Key .Protocol = ProtocolVersion, Key .Command = command, Key .Request = request}, RequestSettings)

        Using pipe = Await ConnectAsync(token).ConfigureAwait(False)
            Dim bytes = New UTF8Encoding(False).GetBytes(envelope & vbLf)
            Await pipe.WriteAsync(bytes, 0, bytes.Length, token).ConfigureAwait(False)
            Await pipe.FlushAsync(token).ConfigureAwait(False)

            Dim reply As JToken
            Using reader As New StreamReader(pipe, New UTF8Encoding(False), False, 4096, True),
                  json As New JsonTextReader(reader) With {
                      .DateParseHandling = DateParseHandling.None,
                      .FloatParseHandling = FloatParseHandling.Decimal}
                If Not Await json.ReadAsync(token).ConfigureAwait(False) Then
                    Throw New IOException($"FiscalHost closed pipe '{_pipeName}' without a reply.")
                End If
                reply = Await JToken.LoadAsync(json, token).ConfigureAwait(False)
            End Using

            Dim replyObject = TryCast(reply, JObject)
            If replyObject Is Nothing Then Throw New InvalidDataException("FiscalHost reply is not a JSON object.")
            Dim hostError = replyObject.GetValue("Error", StringComparison.OrdinalIgnoreCase)
            If hostError IsNot Nothing AndAlso hostError.Type = JTokenType.String Then
                Throw New IOException("FiscalHost: " & hostError.Value(Of String)())
            End If

            Dim result = replyObject.ToObject(Of ReadResult)(ReplySerializer)
            ' Parse and ParseReport walk these lists, so a host that sends null gets empty ones.
            If result.Exchanges Is Nothing Then result.Exchanges = {}
            If result.ParseWarnings Is Nothing Then result.ParseWarnings = New List(Of String)
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Connects to the host's pipe. When it is not open and FiscalHost can be found under the
    ''' installation root, the host is started once with "--pipe &lt;name&gt;" and given
    ''' StartedHostTimeoutMilliseconds to open it.
    ''' </summary>
    Private Async Function ConnectAsync(token As CancellationToken) As Task(Of NamedPipeClientStream)
        Dim pipe = NewPipe()
        Try
            Await pipe.ConnectAsync(ConnectTimeoutMilliseconds, token).ConfigureAwait(False)
            Return pipe
        Catch ex As TimeoutException
            pipe.Dispose()
        Catch
            pipe.Dispose()
            Throw
        End Try

        ' On Windows a pipe whose instances are all busy also times out; the host then runs
        ' already and must not be started twice.
        If OperatingSystem.IsWindows() AndAlso WindowsPipeExists() Then
            Throw New IOException($"FiscalHost pipe '{_pipeName}' is busy.")
        End If

        Dim hostPath = HostExecutable()
        If hostPath Is Nothing Then
            Throw New IOException($"FiscalHost is not running: pipe '{_pipeName}' is not open and no FiscalHost was found under '{_installationRoot}'.")
        End If

        Await HostStartGate.WaitAsync(token).ConfigureAwait(False)
        Try
            ' Another caller may have started the host while this one waited at the gate.
            pipe = NewPipe()
            Try
                Await pipe.ConnectAsync(0, token).ConfigureAwait(False)
                Return pipe
            Catch ex As TimeoutException
                pipe.Dispose()
            Catch
                pipe.Dispose()
                Throw
            End Try

            Dim start As New ProcessStartInfo(hostPath) With {
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .WorkingDirectory = Path.GetDirectoryName(hostPath)}
            start.ArgumentList.Add("--pipe")
            start.ArgumentList.Add(_pipeName)
            Process.Start(start)?.Dispose()

            pipe = NewPipe()
            Try
                Await pipe.ConnectAsync(StartedHostTimeoutMilliseconds, token).ConfigureAwait(False)
                Return pipe
            Catch ex As TimeoutException
                pipe.Dispose()
                Throw New IOException($"FiscalHost was started from '{hostPath}' but did not open pipe '{_pipeName}'.", ex)
            Catch
                pipe.Dispose()
                Throw
            End Try
        Finally
            HostStartGate.Release()
        End Try
    End Function

    Private Function NewPipe() As NamedPipeClientStream
        Return New NamedPipeClientStream(".", _pipeName, PipeDirection.InOut, PipeOptions.Asynchronous)
    End Function

    ''' <summary>
    ''' Lists the pipe namespace instead of opening the pipe, which would take one of its
    ''' instances.
    ''' </summary>
    Private Function WindowsPipeExists() As Boolean
        Try
            Return Directory.EnumerateFiles("\\.\pipe\").Any(
                Function(entry) String.Equals(Path.GetFileName(entry), _pipeName, StringComparison.OrdinalIgnoreCase))
        Catch ex As IOException
            Return False
        Catch ex As UnauthorizedAccessException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' FiscalHost.exe on Windows, FiscalHost elsewhere, directly under the installation root.
    ''' Nothing when there is no root or no such file.
    ''' </summary>
    Private Function HostExecutable() As String
        If String.IsNullOrWhiteSpace(_installationRoot) Then Return Nothing
        Dim fileName = If(OperatingSystem.IsWindows(), "FiscalHost.exe", "FiscalHost")
        Dim candidate = Path.Combine(_installationRoot, fileName)
        Return If(File.Exists(candidate), candidate, Nothing)
    End Function
End Class
