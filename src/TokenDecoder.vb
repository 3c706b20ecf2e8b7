' Splits a JWT on dots, decodes header and payload from base64url into JSON text, and lifts alg,
' sub and exp into a JwtDecodeResult; the third part is not read.
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Class JwtDecoder
    ''' <summary>
    ''' Restores standard base64 and pads to a multiple of four, so "eyJ" becomes "eyJ="; remainder
    ''' 1 gets no padding and FromBase64String throws.
    ''' </summary>
    Private Shared Function Base64UrlDecode(base64Url As String) As String
        Dim base64 As String = base64Url.Replace("-", "+").Replace("_", "/")
        Select Case base64.Length Mod 4
            Case 2 : base64 &= "=="
            Case 3 : base64 &= "="
        End Select
        Dim bytes() As Byte = Convert.FromBase64String(base64)
        Return Encoding.UTF8.GetString(bytes)
    End Function

    ''' <summary>
    ''' Any error, including a null token, a wrong part count or bad JSON, is logged and the partly
    ''' filled result returned, so Header may be set while Algorithm is Nothing.
    ''' </summary>
    Public Shared Function DecodeJwt(jwt As String) As JwtDecodeResult
        Dim decodedToken As New JwtDecodeResult()

        Try
            Dim jwtParts() As String = jwt.Split("."c)
            If jwtParts.Length <> 3 Then
                Throw New ArgumentException("Invalid JWT token format.")
            End If

            decodedToken.Header = Base64UrlDecode(jwtParts(0))
            decodedToken.Payload = Base64UrlDecode(jwtParts(1))

            Dim headerJson As JObject = JObject.Parse(decodedToken.Header)
            Dim payloadJson As JObject = JObject.Parse(decodedToken.Payload)

            decodedToken.Algorithm = headerJson("alg")?.ToString()
            decodedToken.Subject = payloadJson("sub")?.ToString()
            decodedToken.Expire = payloadJson("exp")?.ToString()

        Catch ex As Exception
            Console.WriteLine("Error decoding JWT: " & ex.Message)
        End Try

        Return decodedToken
    End Function

End Class


Public Class JwtDecodeResult
    Public Property Header As String
    Public Property Payload As String
    Public Property Algorithm As String
    Public Property Subject As String
    Public Property Expire As String
End Class
