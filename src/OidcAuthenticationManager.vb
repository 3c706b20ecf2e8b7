' Runs an OpenID Connect sign-in from a local process. GetAccessTokenAsync builds an authorization
' URL with state, nonce and a PKCE S256 challenge, opens it in the default browser, and waits on
' an HttpListener bound to the redirect URI for the browser to come back. The nested TokenHandler
' then exchanges the callback's code at the token endpoint. The id_token and session_state are
' returned in an OidcTokenResult, and SendLogoutRequest takes them later to end the session.
' Configuration lives in Shared fields behind instance properties, so every instance sees the same
' values, and they must be set before a sign-in starts.
Imports System.Collections.Specialized
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' Each property below only forwards to a Shared backing field, so two instances can't hold
''' different endpoints or credentials at the same time.
''' </summary>
Public Class OidcAuthenticationManager
    Implements IOidcAuthenticationManager
    Protected Friend Shared _Token As String
    Protected Friend Shared _GetPort As Integer
    Protected Friend Shared _ClientID As String
    Protected Friend Shared _ClientSecret As String
    Protected Friend Shared _ReturnStatus As String
    Protected Friend Shared _ReturnInt As Integer
    Protected Friend Shared _ResponseText As String
    Protected Friend Shared _ResponseURL As String
    Protected Friend Shared _ResponseStatus As String
    Protected Friend Shared _AuthEndpoint As String
    Protected Friend Shared _TokenReqUri As String
    Protected Friend Shared _TokenReqBody As String
    Protected Friend Shared _LogoutRequestUri As String
    Protected Friend Shared _Scope As String
    Protected Friend Shared _RedirUri As String
    Protected Friend Shared _AuthorizationRequest As String

    ' Randomstring for state pameterverdi ved redirect.
    Private Shared state As String
    ' Pkce genererer en tilfeldig Challenge når man gjør et authcode kall
    Private Shared pkceSecret As String
    ' Nonce er en variant av timestamp, og brukes for at STS skal kunne forsikre seg om at auth-respons er ny
    Private Shared nonce As String
    ' AktivStatus overstyrer ReturnStatus ved LastStatus
    Private ReadOnly AktivStatus As String

    Public Property ClientID As String Implements IOidcAuthenticationManager.ClientID
        Get
            Return _ClientID
        End Get
        Set(ByVal Value As String)
            _ClientID = Value
        End Set
    End Property
    Public Property Scope As String Implements IOidcAuthenticationManager.Scope
        Get
            Return _Scope
        End Get
        Set(ByVal Value As String)
            _Scope = Value
        End Set
    End Property
    Public Property ClientSecret As String Implements IOidcAuthenticationManager.ClientSecret
        Get
            Return _ClientSecret
        End Get
        Set(ByVal Value As String)
            _ClientSecret = Value
        End Set
    End Property
    Public Property AuthEndpoint As String Implements IOidcAuthenticationManager.AuthEndpoint
        Get
            Return _AuthEndpoint
        End Get
        Set(ByVal Value As String)
            _AuthEndpoint = Value
        End Set
    End Property
    Public Property RedirUri As String Implements IOidcAuthenticationManager.RedirUri
        Get
            Return _RedirUri
        End Get
        Set(ByVal Value As String)
            _RedirUri = Value
        End Set
    End Property
    Public Property TokenReqURI As String Implements IOidcAuthenticationManager.TokenReqURI
        Get
            Return _TokenReqUri
        End Get
        Set(ByVal Value As String)
            _TokenReqUri = Value
        End Set
    End Property
    Public Property TokenReqBody As String Implements IOidcAuthenticationManager.TokenReqBody
        Get
            Return _TokenReqBody
        End Get
        Set(ByVal Value As String)
            _TokenReqBody = Value
        End Set
    End Property
    Public Property LogoutReqUri As String Implements IOidcAuthenticationManager.LogoutReqUri
        Get
            Return _LogoutRequestUri
        End Get
        Set(ByVal Value As String)
            _LogoutRequestUri = Value
        End Set
    End Property
    ''' <summary>
    ''' Text written as the HTTP body to the browser when the redirect arrives; GetAccessTokenAsync
    ''' sends it as UTF-8 with an explicit content length.
    ''' </summary>
    Public Property UIresponseURL As String Implements IOidcAuthenticationManager.UIresponseURL
        Get
            Return _ResponseURL
        End Get
        Set(ByVal Value As String)
            _ResponseURL = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading this has a side effect: it copies the instance's AktivStatus into the Shared
    ''' _ReturnStatus and then returns it, so any other value placed in _ReturnStatus is replaced on
    ''' each read.
    ''' </summary>
    Public ReadOnly Property LastStatus As String Implements IOidcAuthenticationManager.LastStatus
        Get
            _ReturnStatus = AktivStatus
            Return _ReturnStatus
        End Get
    End Property

    Public ReadOnly Property UIResponseText As String Implements IOidcAuthenticationManager.UIResponseText
        Get
            Return _ResponseText
        End Get
    End Property

    Public ReadOnly Property UIResponseStatus As String Implements IOidcAuthenticationManager.UIResponseStatus
        Get
            Return _ResponseStatus
        End Get
    End Property

    ''' <summary>
    ''' Runs the async sign-in on the thread pool and waits on Result, so the caller's thread stays
    ''' blocked until the browser returns and the token exchange ends, and failures arrive wrapped
    ''' in an AggregateException.
    ''' </summary>
    Public Function GetAccessToken() As OidcTokenResult Implements IOidcAuthenticationManager.GetAccessToken
        Return Task.Run(Of OidcTokenResult)(Function() GetAccessTokenAsync()).Result
    End Function

    ''' <summary>
    ''' Fills length cryptographically random bytes and turns them into base64url text without
    ''' padding; 16 bytes give 24 base64 characters ending in "==", trimmed to 22, and 64 bytes give
    ''' 86.
    ''' </summary>
    Private Shared Function GenerateRandomString(length As Integer) As String
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            Dim bytes As Byte() = New Byte(length - 1) {}
            rng.GetBytes(bytes)
            Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+", "-").Replace("/", "_")
        End Using
    End Function

    ''' <summary>
    ''' Hashes the UTF-8 bytes of the verifier with SHA-256 and base64url-encodes the 32-byte
    ''' digest, giving 44 characters with one "=" that is trimmed to 43; the token endpoint
    ''' recomputes this from the code_verifier that TokenHandler sends.
    ''' </summary>
    Private Shared Function GeneratePkceChallenge(pkceSecret As String) As String
        Using hasher As SHA256 = SHA256.Create()
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(pkceSecret)
            Dim hash As Byte() = hasher.ComputeHash(bytes)
            Return Convert.ToBase64String(hash).Replace("+"c, "-"c).Replace("/"c, "_"c).TrimEnd("="c)
        End Using
    End Function


    ''' <summary>
    ''' Maps each random byte to chars(byte Mod 62), so a byte of 200 gives index 14, the letter O;
    ''' the result uses only letters and digits and serves as the logout state.
    ''' </summary>
    Private Function GenerateStateRandomString(ByVal length As Integer) As String
        Const chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
        Dim bytes As Byte() = New Byte(length - 1) {}
        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using
        Return New String(bytes.Select(Function(b) chars(b Mod chars.Length)).ToArray())
    End Function

    ''' <summary>
    ''' Nested so it can read the outer class's Shared token endpoint, client credentials and
    ''' redirect URI, which must therefore be set before it runs.
    ''' </summary>
    Public Class TokenHandler
        Public Async Function GetAccessTokenAsync(authorizationCode As String, pkceSecret As String) As Task(Of String)
            Try
                Using client As New HttpClient()
                    ' Token endpoint and client credentials
                    Dim tokenEndpoint As String = _TokenReqUri
                    ' The client authenticates with HTTP Basic using id:secret encoded as UTF-8
                    ' base64, so the secret is not put in the form body.
                    Dim credentials As String = String.Format("{0}:{1}", _ClientID, _ClientSecret)
                    Dim encodedCredentials As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials))

                    client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", encodedCredentials)

                    ' Prepare the request parameters
                    Dim postData As New Dictionary(Of String, String) From {
                        {"grant_type", "authorization_code"},
                        {"code", authorizationCode},
                        {"redirect_uri", _RedirUri},
                        {"code_verifier", pkceSecret}  ' Use your generated PKCE code_verifier here
                        }
                    ' redirect_uri has to equal the one in the authorization request, and
                    ' code_verifier must be the string whose hash was sent as code_challenge, or
                    ' the endpoint rejects the exchange.
                    Dim content As New FormUrlEncodedContent(postData)

                    Dim response As HttpResponseMessage = Await client.PostAsync(tokenEndpoint, content)

                    ' A non-success status becomes an HttpRequestException that carries the
                    ' response body. A success body without id_token fails with a
                    ' NullReferenceException.
                    If response.IsSuccessStatusCode Then
                        Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                        ' Parse the JSON response
                        Dim json As JObject = JObject.Parse(responseBody)
                        ' Extract the ID token, which SendLogoutRequest takes as id_token_hint
                        Dim idToken As String = json("id_token").ToString()
                        Return idToken
                    Else
                        Dim errorContent As String = Await response.Content.ReadAsStringAsync()
                        Throw New HttpRequestException($"Request failed: {response.StatusCode} ({errorContent})")
                    End If
                End Using
            Catch ex As Exception
                ' Logs and rethrows every failure, including the HttpRequestException below and
                ' JSON errors, so the caller sees the original exception.
                Console.WriteLine("Exception: " & ex.Message)
                Throw ' Re-throw the exception to be caught in the calling code
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Each call regenerates the Shared state, verifier and nonce before building the URL; they are
    ''' read back after the callback, so they must stay unchanged until this call finishes.
    ''' </summary>
    Public Async Function GetAccessTokenAsync() As Task(Of OidcTokenResult)
        Dim IdToken As String

        ' Load state with random string
        state = GenerateRandomString(16)
        ' PKCE code_verifier (required length 43-128 characters)
        ' When performing the authorization code flow, the client app 
        ' first generates a code verifier... 
        pkceSecret = GenerateRandomString(64)
        ' Nonce
        nonce = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds().ToString()

        ' ...and then calculates a code challenge value from the code verifier. 
        ' The code challenge is sent with the authorization request.
        Dim codeChallenge As String = GeneratePkceChallenge(pkceSecret)

        ' Construct the authorization URL
        Dim authorizationUrl As String = String.Format("{0}?scope={1}", _AuthEndpoint, Uri.EscapeDataString(_Scope)) &
            "&acr_values=idporten-loa-substantial" &
            String.Format("&client_id={0}", Uri.EscapeDataString(_ClientID)) &
            String.Format("&redirect_uri={0}", Uri.EscapeDataString(_RedirUri)) &
            "&response_type=code" &
            String.Format("&state={0}", Uri.EscapeDataString(state)) &
            String.Format("&nonce={0}", Uri.EscapeDataString(nonce)) &
            String.Format("&code_challenge={0}", Uri.EscapeDataString(codeChallenge)) &
            "&code_challenge_method=S256&ui_locales=nb"

        ' The listener has to run before the browser is launched so the provider's redirect has a
        ' receiver; HttpListener takes the redirect URI as its prefix, so it must be an http(s)
        ' URL ending in a slash.
        Dim listener As New HttpListener()
        listener.Prefixes.Add(_RedirUri)

        Console.WriteLine("authorizationUrl: " & authorizationUrl)

        listener.Start()
        Console.WriteLine("HTTP listener started. Waiting for requests...")

        ' Kick off browser to perform sign-on and give consents.
        Dim startInfo As New ProcessStartInfo(authorizationUrl) With {
            .UseShellExecute = True
            }
        Dim context As HttpListenerContext
        ' If the browser can't be started or waiting fails, the listener is closed and the error
        ' rethrown; the first request to reach the prefix is taken as the callback.
        Try
            Process.Start(startInfo)

            context = Await listener.GetContextAsync()
        Catch
            ' Free the port, so that a later sign-in can start its listener.
            listener.Close()
            Throw
        End Try

        ' Obtain a response object.
        Dim response As HttpListenerResponse = context.Response

        ' Construct a response.
        Dim responseString As String = _ResponseURL
        Dim buffer() As Byte = System.Text.Encoding.UTF8.GetBytes(responseString)
        response.ContentLength64 = buffer.Length

        ' Get a response stream and write the response to it.
        Dim output As System.IO.Stream = response.OutputStream
        output.Write(buffer, 0, buffer.Length)
        output.Close()

        ' Give a little time to let the client (browser) process.
        Await Task.Delay(1000)
        ' End of httplistener case
        listener.Stop()

        ' Get the query string
        Dim queryString As NameValueCollection = context.Request.QueryString

        ' Access individual query parameter values
        If queryString("state") <> state Then Throw New Exception("State does not match")
        ' A missing state comes back as Nothing, which VB compares as an empty string, so it also
        ' fails the check above; code and session_state are used as received and are Nothing when
        ' absent.
        Dim AuthorizationCode As String = queryString("code")
        Dim SessionState As String = queryString("session_state")

        'REQUEST AN ACCESS TOKEN
        Dim GetAccessHandler As New TokenHandler
        ' The verifier passed here is the Shared pkceSecret generated at the top of this call,
        ' matching the challenge in the URL.
        IdToken = Await GetAccessHandler.GetAccessTokenAsync(AuthorizationCode, pkceSecret)

        ' SessionState is kept for SendLogoutRequest, which escapes it and so needs a non-Nothing
        ' value.
        Dim result As OidcTokenResult = New OidcTokenResult() With {.IdToken = IdToken, .SessionState = SessionState}

        Return result

    End Function

    ''' <summary>
    ''' Sends a GET carrying the id_token as hint, a fixed local post-logout address and a fresh
    ''' state; the local state shadows the Shared one. Uri.EscapeDataString throws
    ''' ArgumentNullException on Nothing, so both arguments must be set.
    ''' </summary>
    Public Async Function SendLogoutRequest(idToken As String, sessionState As String) As Task
        ' Construct the logout request URL with query parameters
        Dim logoutRequestUri As String = _LogoutRequestUri
        Dim postLogoutRedirectUri As String = "http://localhost:8988/auth/logoutsuccess"
        Dim state As String = GenerateStateRandomString(16)

        Dim logoutRequestUrl As String = $"{logoutRequestUri}?" &
            $"id_token_hint={Uri.EscapeDataString(idToken)}" &
            $"&post_logout_redirect_uri={Uri.EscapeDataString(postLogoutRedirectUri)}" &
            $"&state={Uri.EscapeDataString(state)}" &
            $"&session_state={Uri.EscapeDataString(sessionState)}"

        Using client As New HttpClient()
            ' Failures only reach the console: a non-success status prints code and body, an
            ' HttpRequestException prints its message, and other exception types propagate.
            Try
                Dim response As HttpResponseMessage = Await client.GetAsync(logoutRequestUrl)
                If response.IsSuccessStatusCode Then
                    Console.WriteLine("Logout request successful.")
                Else
                    Dim responseContent As String = Await response.Content.ReadAsStringAsync()
                    Console.WriteLine($"Logout request failed: {response.StatusCode}")
                    Console.WriteLine($"Response content: {responseContent}")
                End If
            Catch ex As HttpRequestException
                Console.WriteLine("Request Exception: " & ex.Message)
            End Try
        End Using
    End Function


End Class
