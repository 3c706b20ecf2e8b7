''' <summary>
''' A stand-in for the OpenID Connect provider, for the tests and the example; not a real sign-in
''' service. It serves one client on an HttpListener bound to localhost: /authorize, /token and
''' /endsession. The ID token is a JWT signed HS256 with the client secret; the access token is opaque.
''' </summary>
Public Class OidcProvider
    Private ReadOnly listener As New HttpListener()
    Private ReadOnly issuer As String
    Private ReadOnly clientId As String
    Private ReadOnly clientSecret As String
    Private ReadOnly subject As String
    ' Each single-use code maps to the authorization request it was issued for.
    Private ReadOnly codes As New Dictionary(Of String, NameValueCollection)
    Private ReadOnly sessions As New HashSet(Of String)

    ''' <summary>
    ''' Arguments: port, client id, client secret, subject of the user who signs in.
    ''' </summary>
    Public Shared Sub Main(args As String())
        Dim provider As New OidcProvider(CInt(args(0)), args(1), args(2), args(3))
        provider.Start()
        Console.WriteLine("Provider stand-in serving " & provider.issuer)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub New(port As Integer, clientId As String, clientSecret As String, subject As String)
        issuer = $"http://localhost:{port}/"
        listener.Prefixes.Add(issuer)
        Me.clientId = clientId
        Me.clientSecret = clientSecret
        Me.subject = subject
    End Sub

    Public Sub Start()
        listener.Start()
        Task.Run(AddressOf Serve)
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Async Function Serve() As Task
        Do
            Dim context As HttpListenerContext
            Try
                context = Await listener.GetContextAsync()
            Catch ex As Exception
                Return ' the listener was stopped
            End Try
            Try
                Select Case context.Request.Url.AbsolutePath
                    Case "/authorize" : Authorize(context.Request.QueryString, context.Response)
                    Case "/token" : Token(context.Request, context.Response)
                    Case "/endsession" : EndSession(context.Request.QueryString, context.Response)
                    Case Else : Answer(context.Response, 404, "not found")
                End Select
            Catch ex As Exception
                Answer(context.Response, 400, ex.Message)
            End Try
        Loop
    End Function

    Private Sub Authorize(query As NameValueCollection, response As HttpListenerResponse)
        ' Unlike an OpenID Connect provider, this stub does not check that scope holds openid, and
        ' it does not match redirect_uri against a registered list.
        If query("client_id") <> clientId OrElse query("response_type") <> "code" OrElse query("code_challenge_method") <> "S256" Then
            Answer(response, 400, "unknown client_id, or response_type or code_challenge_method not supported")
            Return
        End If
        Dim code As String = RandomText()
        Dim sessionState As String = RandomText()
        ' Codes never expire here, whereas OAuth 2.0 requires authorization codes to be
        ' short-lived.
        codes(code) = query ' holds client_id, redirect_uri, code_challenge and nonce
        sessions.Add(sessionState)
        Dim redirectUri As String = query("redirect_uri")
        response.Redirect(redirectUri & If(redirectUri.Contains("?"), "&", "?") &
            $"code={code}&state={Uri.EscapeDataString(If(query("state"), ""))}&session_state={sessionState}")
        response.Close()
    End Sub

    Private Sub Token(request As HttpListenerRequest, response As HttpListenerResponse)
        ' Only HTTP Basic client authentication is accepted, although the standard also allows the
        ' secret in the form body; grant_type is never checked.
        If request.Headers("Authorization") <> "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(clientId & ":" & clientSecret)) Then
            Answer(response, 401, New JObject From {{"error", "invalid_client"}}.ToString())
            Return
        End If
        Dim form As NameValueCollection
        Using reader As New IO.StreamReader(request.InputStream)
            form = HttpUtility.ParseQueryString(reader.ReadToEnd())
        End Using
        Dim issued As NameValueCollection = Nothing
        If Not codes.Remove(If(form("code"), ""), issued) OrElse form("redirect_uri") <> issued("redirect_uri") OrElse
            Base64Url(SHA256.HashData(Encoding.ASCII.GetBytes(If(form("code_verifier"), "")))) <> issued("code_challenge") Then
            Answer(response, 400, New JObject From {{"error", "invalid_grant"}}.ToString())
            Return
        End If
        Const expiresIn As Integer = 3600
        Dim now As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
        Dim claims As New JObject From {{"iss", issuer}, {"aud", clientId}, {"sub", subject}, {"iat", now}, {"exp", now + expiresIn}, {"nonce", issued("nonce")}}
        Dim unsigned As String = Base64Url(Encoding.UTF8.GetBytes("{""alg"":""HS256"",""typ"":""JWT""}")) & "." &
            Base64Url(Encoding.UTF8.GetBytes(claims.ToString(Newtonsoft.Json.Formatting.None)))
        Dim jwt As String = unsigned & "." & Signature(unsigned)
        Answer(response, 200, New JObject From {{"access_token", RandomText()}, {"id_token", jwt}, {"token_type", "Bearer"}, {"expires_in", expiresIn}}.ToString())
    End Sub

    ''' <summary>
    ''' This stub always answers with text and never redirects to a post_logout_redirect_uri, as a
    ''' standard end-session endpoint may.
    ''' </summary>
    Private Sub EndSession(query As NameValueCollection, response As HttpListenerResponse)
        Dim token As String = If(query("id_token_hint"), "")
        Dim dot As Integer = token.LastIndexOf("."c)
        If dot < 0 OrElse Signature(token.Substring(0, dot)) <> token.Substring(dot + 1) Then
            Answer(response, 400, "id_token_hint is not a token of this provider")
        ElseIf Not sessions.Remove(If(query("session_state"), "")) Then
            Answer(response, 400, "no such session")
        Else
            Answer(response, 200, "signed out")
        End If
    End Sub

    Private Function Signature(unsigned As String) As String
        Return Base64Url(HMACSHA256.HashData(Encoding.UTF8.GetBytes(clientSecret), Encoding.ASCII.GetBytes(unsigned)))
    End Function

    Private Shared Function Base64Url(bytes As Byte()) As String
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    Private Shared Function RandomText() As String
        Return Base64Url(RandomNumberGenerator.GetBytes(32))
    End Function

    Private Shared Sub Answer(response As HttpListenerResponse, status As Integer, body As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
        response.StatusCode = status
        response.OutputStream.Write(bytes, 0, bytes.Length)
        response.Close()
    End Sub
End Class
