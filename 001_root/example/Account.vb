Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

''' <summary>
''' The account step the library has no call for: the e-mail confirmation (the app confirms
''' through its own C# client). So the example sends user.confirm-email itself, in the envelope
''' the library's client sends. Everything else goes through the library.
''' </summary>
Public Module Account

    ''' <summary>
    ''' The stand-in server can't send e-mail: it writes the code to its log (XNET_STUB_LOG).
    ''' </summary>
    Public Sub ConfirmEmail(username As String, password As String)
        Dim logPath = If(Environment.GetEnvironmentVariable("XNET_STUB_LOG"), "/tmp/xnet-stub/server.log")
        Dim code As String = Nothing
        For attempt = 1 To 20
            Using stream As New FileStream(logPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), reader As New StreamReader(stream)
                Dim match = Regex.Match(reader.ReadToEnd(), Regex.Escape(username) & " <[^>]+>: ([A-Z0-9]+)")
                If match.Success Then code = match.Groups(1).Value : Exit For
            End Using
            Threading.Thread.Sleep(100)
        Next
        If code Is Nothing Then Throw New InvalidOperationException("no confirmation code in " & logPath)
        Send(username, password, "user.confirm-email", New JObject From {{"username", username}, {"code", code}})
    End Sub

    Private Function Send(username As String, password As String, operation As String, data As JObject) As JToken
        Dim envelope As New JObject From {
            {"schemaVersion", 1}, {"messageId", Guid.NewGuid()},
            {"authentication", New JObject From {{"username", username}, {"password", password}}},
            {"operation", operation}, {"sentAtUtc", DateTimeOffset.UtcNow.ToString("O")},
            {"expiresAtUtc", DateTimeOffset.UtcNow.AddMinutes(2).ToString("O")}, {"data", data}}
        Dim endpoint = Environment.GetEnvironmentVariable("XNET_API_ENDPOINT")
        Using http As New HttpClient(), content As New StringContent(envelope.ToString(), Encoding.UTF8, "application/json")
            Dim answer = JObject.Parse(http.PostAsync(endpoint, content).Result.Content.ReadAsStringAsync().Result)
            If answer("error") IsNot Nothing AndAlso answer("error").Type <> JTokenType.Null Then
                Throw New InvalidOperationException(operation & ": " & answer("error")("message")?.ToString())
            End If
            Return answer("data")
        End Using
    End Function
End Module
