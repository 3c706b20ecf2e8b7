''' <summary>
''' Holds the id_token and session_state returned by a sign-in.
''' </summary>
Public Class OidcTokenResult
    Public Property IdToken As String
    Public Property SessionState As String

End Class
