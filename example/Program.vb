''' <summary>
''' Signs in, decodes the token and signs out. Arguments: the provider's base URL (ending in "/"),
''' the client id and secret, and a RedirUri on localhost ending in "/".
''' </summary>
Module Program
    Sub Main(args As String())
        Dim manager As New OidcAuthenticationManager() With {
            .AuthEndpoint = args(0) & "authorize", .TokenReqURI = args(0) & "token", .LogoutReqUri = args(0) & "endsession",
            .ClientID = args(1), .ClientSecret = args(2), .RedirUri = args(3),
            .UIresponseURL = "<p>Signed in. You may close this page.</p>", .Scope = "openid"}
        Dim result As OidcTokenResult = manager.GetAccessToken()
        Console.WriteLine("SessionState: " & result.SessionState)
        Dim token As JwtDecodeResult = JwtDecoder.DecodeJwt(result.IdToken)
        Console.WriteLine($"Algorithm: {token.Algorithm}, Subject: {token.Subject}, Expire: {token.Expire}")
        manager.SendLogoutRequest(result.IdToken, result.SessionState).Wait()
    End Sub
End Module
