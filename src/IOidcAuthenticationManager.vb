''' <summary>
''' The settings and the sign-in call that OidcAuthenticationManager offers a calling program.
''' </summary>
Public Interface IOidcAuthenticationManager
    Property ClientID As String
    Property Scope As String
    Property ClientSecret As String
    Property AuthEndpoint As String
    Property RedirUri As String
    Property TokenReqURI As String
    Property TokenReqBody As String
    Property LogoutReqUri As String
    Property UIresponseURL As String
    ReadOnly Property LastStatus As String
    ReadOnly Property UIResponseText As String
    ReadOnly Property UIResponseStatus As String
    Function GetAccessToken() As OidcTokenResult
End Interface
