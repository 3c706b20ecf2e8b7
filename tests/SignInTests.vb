''' <summary>
''' Sign-in and sign-out through the provider stand-in, with stubs/xdg-open as the browser. The
''' library's settings are Shared, so these tests stay in one class and never run in parallel.
''' </summary>
Public Class SignInTests
    Implements IDisposable
    Private Const ProviderUrl As String = "http://localhost:18989/"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own provider on this port
    ''' and frees the port in Dispose.
    ''' </summary>
    Private ReadOnly provider As New OidcProvider(18989, "test-client", "test-secret", "alice")

    Public Sub New()
        ' The path climbs from the build output folder to the project's stubs folder, so the stub
        ' xdg-open is found before any real one; ":" is the Unix PATH separator.
        Dim stubs As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../stubs"))
        ' The process PATH outlives each test instance, so this check keeps the folder from being
        ' prepended once per test.
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(stubs) Then
            Environment.SetEnvironmentVariable("PATH", stubs & ":" & Environment.GetEnvironmentVariable("PATH"))
        End If
        provider.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        provider.Stop()
    End Sub

    Private Shared Function Manager(clientSecret As String) As OidcAuthenticationManager
        Return New OidcAuthenticationManager() With {
            .ClientID = "test-client", .ClientSecret = clientSecret, .Scope = "openid",
            .AuthEndpoint = ProviderUrl & "authorize", .TokenReqURI = ProviderUrl & "token", .LogoutReqUri = ProviderUrl & "endsession",
            .RedirUri = "http://localhost:18990/", .UIresponseURL = "<p>Signed in.</p>"}
    End Function

    <Fact>
    Public Sub SignInReturnsTheProvidersTokenAndSession()
        Dim result As OidcTokenResult = Manager("test-secret").GetAccessToken()
        Dim decoded As JwtDecodeResult = JwtDecoder.DecodeJwt(result.IdToken)
        Assert.Equal("HS256", decoded.Algorithm)
        Assert.Equal("alice", decoded.Subject)
        Assert.False(String.IsNullOrEmpty(result.SessionState))
    End Sub

    <Fact>
    Public Sub SignInWithAWrongSecretFailsUnauthorized()
        ' The provider answers 401 to a wrong secret, and GetAccessToken surfaces it as an
        ' AggregateException wrapping an HttpRequestException.
        Dim failure As AggregateException = Assert.Throws(Of AggregateException)(Function() Manager("wrong-secret").GetAccessToken())
        Assert.Contains("Unauthorized", Assert.IsType(Of HttpRequestException)(failure.InnerException).Message)
    End Sub

    <Fact>
    Public Sub SignOutEndsTheSessionOnce()
        Dim signIn As OidcAuthenticationManager = Manager("test-secret")
        Dim result As OidcTokenResult = signIn.GetAccessToken()
        Dim standardOut As TextWriter = Console.Out
        Dim log As New StringWriter()
        ' SendLogoutRequest reports its outcome only on the console, so the output is captured to
        ' check it.
        Console.SetOut(log)
        Try
            signIn.SendLogoutRequest(result.IdToken, result.SessionState).Wait()
            Assert.Contains("Logout request successful.", log.ToString())
            ' The provider removes the session on the first sign-out, so the same session_state
            ' gets a 400 the second time.
            signIn.SendLogoutRequest(result.IdToken, result.SessionState).Wait()
            Assert.Contains("Logout request failed: BadRequest", log.ToString())
        Finally
            Console.SetOut(standardOut)
        End Try
    End Sub
End Class
