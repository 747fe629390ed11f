' Sends commands to a JSON command server over HTTP and turns the replies into the app's result
' objects. Send, SendRegistration and SendLogin each build an envelope with credentials, client
' identity, a conversation, an operation name and a data payload. They post it through one shared
' HttpClient and read the reply's error or data field. The endpoint, app id and app version are
' looked up again for each envelope. Failures, including caught transport exceptions, come back as
' unsuccessful results, and when an XNetNotificationContext is current each outcome is also passed
' to its ObserveResult.
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json.Linq

Imports NewtonsoftJsonSerializer = Newtonsoft.Json.JsonSerializer

Friend NotInheritable Class XNetRootDataClient

    Private Const DefaultEndpoint As String = "https://vps.example:50443/api/commands"
    ''' <summary>
    ''' The session id is created once per process and sent in every envelope, so the server can
    ''' link all requests from one running client.
    ''' </summary>
    Private Shared ReadOnly ClientSessionId As Guid = Guid.NewGuid()
    ''' <summary>
    ''' A single client is reused for every call. A request that runs past 65 seconds throws, and
    ''' each method's catch turns that into a failed result.
    ''' </summary>
    Private Shared ReadOnly Http As New HttpClient() With {
        .Timeout = TimeSpan.FromSeconds(65)
    }

    ''' <summary>
    ''' The private constructor blocks instances, because only shared members are used.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Registration is handled before the credential check because it carries its own username and
    ''' password inside New_User_Data, not in Username and Password.
    ''' </summary>
    Public Shared Function Send(ByVal dataIn As Data_In, ByVal serverAddress As String) As Data_Out
        If dataIn Is Nothing Then
            Return Failed("Недостига Data_In барање.")
        End If

        If dataIn.Operation_Type = Operation_Type.Register_User Then
            Return SendRegistration(dataIn.New_User_Data)
        End If

        If String.IsNullOrWhiteSpace(dataIn.Username) OrElse String.IsNullOrEmpty(dataIn.Password) Then
            Return Failed("Недостигаат кориснички податоци за XNet Listener.")
        End If

        Try
            ' CreateDefault applies any global JsonConvert default settings when the whole Data_In
            ' is serialized.
            Dim request = JObject.FromObject(dataIn, NewtonsoftJsonSerializer.CreateDefault())
            ' The credentials are removed from the payload so they travel only in the
            ' authentication block below.
            request.Remove("Username")
            request.Remove("Password")

            Dim messageId = Guid.NewGuid()
            Dim conversationId = Guid.NewGuid()
            ' This builds the same layout as CreateEnvelope, but with its own operation name and a
            ' data object that wraps the request together with the server address.
            Dim envelope As New JObject From {
                {"schemaVersion", 1},
                {"messageId", messageId}
            }
            envelope.Add("authentication", New JObject From {
                {"username", dataIn.Username},
                {"password", dataIn.Password}
            })
            envelope.Add("client", New JObject From {
                {"appId", ResolveAppId()},
                {"appVersion", ResolveAppVersion()},
                {"clientSessionId", ClientSessionId}
            })
            envelope.Add("conversation", New JObject From {
                {"id", conversationId},
                {"turn", 1}
            })
            envelope.Add("operation", "root.data")
            ' The "O" format writes a round-trip ISO 8601 timestamp with offset. The expiry comes
            ' from a second UtcNow call, so it is about two minutes after sentAtUtc.
            envelope.Add("sentAtUtc", DateTimeOffset.UtcNow.ToString("O"))
            envelope.Add("expiresAtUtc", DateTimeOffset.UtcNow.AddMinutes(2).ToString("O"))
            envelope.Add("data", New JObject From {
                {"request", request},
                {"serverAddress", If(serverAddress, String.Empty)}
            })
            Dim notificationContext = XNetNotificationContext.Current
            ' The workflow fields are added only when a notification context exists and the
            ' resolved app id equals this one value.
            If notificationContext IsNot Nothing AndAlso ResolveAppId() = "magmath-6" Then
                envelope("notificationWorkflowId") = JToken.FromObject(notificationContext.WorkflowId)
                envelope("notificationWorkflowVersion") = 2
            End If

            Using requestMessage As New HttpRequestMessage(HttpMethod.Post, ResolveEndpoint())
                requestMessage.Content = New StringContent(envelope.ToString(Newtonsoft.Json.Formatting.None), Encoding.UTF8, "application/json")
                ' This is a synchronous send, and the body read below blocks on the async call, so
                ' the calling thread waits for the whole exchange.
                Using response = Http.Send(requestMessage)
                    Dim responseText = response.Content.ReadAsStringAsync().ConfigureAwait(False).GetAwaiter().GetResult()
                    ' An empty body is reported with the numeric status, for example a blank 502
                    ' reply gives a message ending in "(502)".
                    If String.IsNullOrWhiteSpace(responseText) Then
                        Return Failed($"XNet Listener врати празен HTTP одговор ({CInt(response.StatusCode)}).")
                    End If

                    Dim responseJson = JObject.Parse(responseText)
                    Dim errorToken = responseJson("error")
                    ' The HTTP status is not tested on its own. A non-null error field decides
                    ' failure, using its message or, when that is missing, "HTTP" plus the code,
                    ' such as "HTTP 500".
                    If errorToken IsNot Nothing AndAlso errorToken.Type <> JTokenType.Null Then
                        Return Failed(If(errorToken("message")?.ToString(), $"XNet Listener HTTP {CInt(response.StatusCode)}"))
                    End If

                    Dim dataToken = responseJson("data")
                    ' A missing, null or non-object data field counts as a failure even when no
                    ' error was given.
                    If dataToken Is Nothing OrElse dataToken.Type <> JTokenType.Object Then
                        Return Failed("XNet Listener не врати root Data_Out payload.")
                    End If

                    Dim result = dataToken.ToObject(Of Data_Out)()
                    ' Success does not go through Failed, so the outcome is reported to the
                    ' context here. A result that deserializes to Nothing is returned without
                    ' being reported.
                    If result IsNot Nothing AndAlso notificationContext IsNot Nothing Then notificationContext.ObserveResult(result.Success, result.Message)
                    Return result
                End Using
            End Using
        Catch ex As Exception
            ' GetBaseException takes the innermost exception's message, for example the socket
            ' error under an HttpRequestException.
            Return Failed($"XNet Listener transport error: {ex.GetBaseException().Message}")
        End Try
    End Function

    ''' <summary>
    ''' Registration always uses the fixed "user.register" operation and ignores the server address.
    ''' </summary>
    Private Shared Function SendRegistration(ByVal model As New_User_Data_In) As Data_Out
        If model Is Nothing OrElse String.IsNullOrWhiteSpace(model.Username) OrElse String.IsNullOrEmpty(model.Password) Then
            Return Failed("Недостигаат податоци за регистрација на корисник.")
        End If

        Try
            Dim language = 1
            ' TryParse sets the value to 0 when it fails, so the default of 1 is set again. "2"
            ' gives 2, while "" or Nothing gives 1.
            If Not Integer.TryParse(model.Language_ID, language) Then language = 1

            Dim data As New JObject From {
                {"name", model.Name},
                {"surname", model.Surname},
                {"username", model.Username},
                {"password", model.Password},
                {"phone", model.Phone},
                {"email", model.Email},
                {"languageId", language},
                {"profilePicture", model.Profile_Picture}
            }

            Dim envelope = CreateEnvelope(model.Username, model.Password, "user.register", data)
            Using requestMessage As New HttpRequestMessage(HttpMethod.Post, ResolveEndpoint())
                requestMessage.Content = New StringContent(envelope.ToString(Newtonsoft.Json.Formatting.None), Encoding.UTF8, "application/json")
                Using response = Http.Send(requestMessage)
                    ' Unlike Send there is no empty-body check here. An empty reply makes Parse
                    ' throw, and the catch reports it as a transport error.
                    Dim responseJson = JObject.Parse(response.Content.ReadAsStringAsync().ConfigureAwait(False).GetAwaiter().GetResult())
                    If responseJson("error") IsNot Nothing AndAlso responseJson("error").Type <> JTokenType.Null Then
                        Return Failed(If(responseJson("error")("message")?.ToString(), "XNet Listener registration failed."))
                    End If

                    ' A missing data field or userId gives 0. For example, {"data":{"userId":57}}
                    ' gives success with User_ID 57, and {"data":{}} gives failure.
                    Dim userId = If(responseJson("data")?.Value(Of Integer?)("userId"), 0)
                    Dim notificationContext = XNetNotificationContext.Current
                    If notificationContext IsNot Nothing Then notificationContext.ObserveResult(userId > 0, If(userId > 0, "", "XNet Listener не врати кориснички ID."))
                    Return New Data_Out() With {
                .Success = userId > 0,
                .Status = If(userId > 0, Get_Data_Result_Status.Success_Response, Get_Data_Result_Status.Error),
                .Message = If(userId > 0, "", "XNet Listener не врати кориснички ID."),
                .New_User_Result = New New_User_Data_Out With {
                    .Success = userId > 0,
                    .User_ID = userId
                }}
                End Using
            End Using
        Catch ex As Exception
            Return Failed($"XNet Listener transport error: {ex.GetBaseException().Message}")
        End Try
    End Function

    ''' <summary>
    ''' Login returns Data_Out_Login rather than Data_Out, so Failed cannot be used. Each failure
    ''' branch below reports to the notification context itself, except this early credential check,
    ''' which reports nothing.
    ''' </summary>
    Public Shared Function SendLogin(ByVal username As String, ByVal password As String) As Data_Out_Login
        If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrEmpty(password) Then
            Return New Data_Out_Login() With {
            .Success = False,
            .Message = "Недостигаат кориснички податоци за XNet Listener."
        }
        End If

        Try
            Dim envelope = CreateEnvelope(username, password, "user.login", New JObject())
            Using requestMessage As New HttpRequestMessage(HttpMethod.Post, ResolveEndpoint())
                requestMessage.Content = New StringContent(envelope.ToString(Newtonsoft.Json.Formatting.None), Encoding.UTF8, "application/json")
                Using response = Http.Send(requestMessage)
                    Dim responseJson = JObject.Parse(response.Content.ReadAsStringAsync().ConfigureAwait(False).GetAwaiter().GetResult())
                    If responseJson("error") IsNot Nothing AndAlso responseJson("error").Type <> JTokenType.Null Then
                        If XNetNotificationContext.Current IsNot Nothing Then XNetNotificationContext.Current.ObserveResult(False, If(responseJson("error")("message")?.ToString(), "XNet Listener login failed."))
                        Return New Data_Out_Login() With {
                        .Success = False,
                        .Message = If(responseJson("error")("message")?.ToString(), "XNet Listener login failed.")
                    }
                    End If

                    ' The profile is read from data.finmath and must be a JSON object. A null or
                    ' array value is treated as missing.
                    Dim userToken = responseJson("data")?("finmath")
                    If userToken Is Nothing OrElse userToken.Type <> JTokenType.Object Then
                        If XNetNotificationContext.Current IsNot Nothing Then XNetNotificationContext.Current.ObserveResult(False, "XNet Listener не врати Finmath профил.")
                        Return New Data_Out_Login() With {
                        .Success = False,
                        .Message = "XNet Listener не врати Finmath профил."
                    }
                    End If

                    ' Username and Password are copied from the arguments, not from the reply. A
                    ' missing id becomes 0, while languageId and confirmed stay Nothing when
                    ' absent.
                    Dim user As New User() With {
                    .ID = userToken.Value(Of Integer?)("id").GetValueOrDefault(),
                    .Name = userToken.Value(Of String)("name"),
                    .Surname = userToken.Value(Of String)("surname"),
                    .Username = username,
                    .Password = password,
                    .PID = userToken.Value(Of String)("pid"),
                    .Address = userToken.Value(Of String)("address"),
                    .City = userToken.Value(Of String)("city"),
                    .Country = userToken.Value(Of String)("country"),
                    .Phone = userToken.Value(Of String)("phone"),
                    .EMail = userToken.Value(Of String)("email"),
                    .Language_ID = userToken.Value(Of Integer?)("languageId"),
                    .Confirmed = userToken.Value(Of Boolean?)("confirmed")
                }

                    ' A missing connections field gives an empty loop, and children that are not
                    ' objects are skipped by OfType.
                    For Each connectionToken In If(userToken("connections")?.Children().OfType(Of JObject)(), Enumerable.Empty(Of JObject)())
                        user.Connections.Add(New User_Connection() With {
                        .ID = connectionToken.Value(Of Integer?)("id").GetValueOrDefault(),
                        .Internal_ID = connectionToken.Value(Of Integer?)("internalId").GetValueOrDefault(),
                        .User_ID = connectionToken.Value(Of Integer?)("userId").GetValueOrDefault(),
                        .Company_Row_ID = connectionToken.Value(Of Integer?)("companyRowId"),
                        .Company_ID = connectionToken.Value(Of String)("companyId"),
                        .User_OK = connectionToken.Value(Of Boolean?)("userOk"),
                        .Company_OK = connectionToken.Value(Of Boolean?)("companyOk"),
                        .Role = CType(connectionToken.Value(Of Integer?)("role").GetValueOrDefault(), User_Role),
                        .Warehouse_ID = connectionToken.Value(Of Integer?)("warehouseId"),
                        .Short_Name = connectionToken.Value(Of String)("shortName"),
                        .Server_Address = connectionToken.Value(Of String)("serverAddress"),
                        .Database = connectionToken.Value(Of String)("database"),
                        .Local_IP = connectionToken.Value(Of String)("localIp"),
                        .Description = connectionToken.Value(Of String)("description"),
                        .Address = connectionToken.Value(Of String)("address"),
                        .City = connectionToken.Value(Of String)("city"),
                        .Country = connectionToken.Value(Of String)("country"),
                        .Phone = connectionToken.Value(Of String)("phone"),
                        .Mail = connectionToken.Value(Of String)("mail"),
                        .Database_Username = connectionToken.Value(Of String)("databaseUsername"),
                        .Database_Password = connectionToken.Value(Of String)("databasePassword"),
                        .Logo = connectionToken.Value(Of String)("logo"),
                        .User = user
                    })
                    Next

                    If XNetNotificationContext.Current IsNot Nothing Then XNetNotificationContext.Current.ObserveResult(True, "")
                    Return New Data_Out_Login() With {
                    .Success = True,
                    .Message = "",
                    .User = user,
                    .Connection = user.Connections
                }
                End Using
            End Using
        Catch ex As Exception
            If XNetNotificationContext.Current IsNot Nothing Then XNetNotificationContext.Current.ObserveResult(False, ex.GetBaseException().Message)
            Return New Data_Out_Login() With {
            .Success = False,
            .Message = $"XNet Listener transport error: {ex.GetBaseException().Message}"
        }
        End Try
    End Function

    ''' <summary>
    ''' Each call gets a new message id and conversation id, and every conversation starts at turn
    ''' 1. The workflow fields follow the same rule as in Send.
    ''' </summary>
    Private Shared Function CreateEnvelope(ByVal username As String, ByVal password As String, ByVal operation As String, ByVal data As JObject) As JObject
        Dim envelope As New JObject From {
            {"schemaVersion", 1},
            {"messageId", Guid.NewGuid()}
        }
        envelope.Add("authentication", New JObject From {
            {"username", username},
            {"password", password}
        })
        envelope.Add("client", New JObject From {
            {"appId", ResolveAppId()},
            {"appVersion", ResolveAppVersion()},
            {"clientSessionId", ClientSessionId}
        })
        envelope.Add("conversation", New JObject From {
            {"id", Guid.NewGuid()},
            {"turn", 1}
        })
        envelope.Add("operation", operation)
        envelope.Add("sentAtUtc", DateTimeOffset.UtcNow.ToString("O"))
        envelope.Add("expiresAtUtc", DateTimeOffset.UtcNow.AddMinutes(2).ToString("O"))
        envelope.Add("data", data)
        Dim notificationContext = XNetNotificationContext.Current
        If notificationContext IsNot Nothing AndAlso ResolveAppId() = "magmath-6" Then
            envelope("notificationWorkflowId") = JToken.FromObject(notificationContext.WorkflowId)
            envelope("notificationWorkflowVersion") = 2
        End If
        Return envelope
    End Function

    ''' <summary>
    ''' The variable is read on each call, so a change takes effect on the next request. A blank
    ''' value falls back to the default, and surrounding spaces are trimmed.
    ''' </summary>
    Private Shared Function ResolveEndpoint() As String
        Dim configured = Environment.GetEnvironmentVariable("XNET_API_ENDPOINT")
        If String.IsNullOrWhiteSpace(configured) Then Return DefaultEndpoint
        Return configured.Trim()
    End Function

    ''' <summary>
    ''' A non-blank XNET_APP_ID wins. Otherwise the process name is checked case-insensitively
    ''' against each pattern in turn, and the first match decides. A process named "magmath6 pro"
    ''' gives "magmath-6", and a name with no match gives "undefined-client".
    ''' </summary>
    Private Shared Function ResolveAppId() As String
        Dim configured = Environment.GetEnvironmentVariable("XNET_APP_ID")
        If Not String.IsNullOrWhiteSpace(configured) Then Return configured.Trim()

        Dim processName = Process.GetCurrentProcess().ProcessName
        If processName.Contains("Finmath 3", StringComparison.OrdinalIgnoreCase) OrElse processName.Contains("Finmath3", StringComparison.OrdinalIgnoreCase) Then
            Return "finmath-3"
        ElseIf processName.Contains("Magmat B", StringComparison.OrdinalIgnoreCase) Then
            Return "magmat-b"
        ElseIf processName.Contains("Magmath 6", StringComparison.OrdinalIgnoreCase) OrElse processName.Contains("Magmath6", StringComparison.OrdinalIgnoreCase) Then
            Return "magmath-6"
        ElseIf processName.Contains("VelriMex 2", StringComparison.OrdinalIgnoreCase) Then
            Return "velrimex-2"
        End If

        Return "undefined-client"
    End Function

    Private Shared Function ResolveAppVersion() As String
        ' This gives Nothing when there is no entry assembly or version, and the envelope then
        ' carries a null appVersion.
        Return Reflection.Assembly.GetEntryAssembly()?.GetName().Version?.ToString()
    End Function

    ''' <summary>
    ''' This reports the failure to the current context, if any, before building the result, so
    ''' callers that return Failed do not report it again.
    ''' </summary>
    Private Shared Function Failed(ByVal message As String) As Data_Out
        If XNetNotificationContext.Current IsNot Nothing Then XNetNotificationContext.Current.ObserveResult(False, message)
        Return New Data_Out() With {
            .Success = False,
            .Status = Get_Data_Result_Status.Error,
            .Message = message
        }
    End Function

End Class
