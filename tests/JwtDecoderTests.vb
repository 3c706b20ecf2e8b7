''' <summary>
''' Checks JwtDecoder.DecodeJwt against tokens built from JSON text with Base64Url: a well-formed
''' token must give back its header, payload and claims, and a malformed one must give nulls rather
''' than throw.
''' </summary>
Public Class JwtDecoderTests
    Private Const Header As String = "{""alg"":""RS256"",""typ"":""JWT"",""kid"":""k1""}" ' base64 ends in "="

    ''' <summary>
    ''' Encodes the way a JWT segment is encoded: trailing "=" is dropped and "+" and "/" become "-"
    ''' and "_", so the decoder has to restore both.
    ''' </summary>
    Private Shared Function Base64Url(json As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(json)).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    <Fact>
    Public Sub DecodesSegmentsWhosePaddingWasDropped()
        Dim payload As String = "{""sub"":""user?>~"",""exp"":1767225600}" ' base64 ends in "==" and holds "-"
        ' The third segment is plain text, so this test passes only if DecodeJwt does not verify
        ' it.
        Dim decoded As JwtDecodeResult = JwtDecoder.DecodeJwt(Base64Url(Header) & "." & Base64Url(payload) & ".signature")
        Assert.Equal(Header, decoded.Header)
        Assert.Equal(payload, decoded.Payload)
        Assert.Equal("RS256", decoded.Algorithm)
        Assert.Equal("user?>~", decoded.Subject)
        Assert.Equal("1767225600", decoded.Expire)
    End Sub

    <Fact>
    Public Sub MalformedTokensReturnWhatWasDecodedWithoutThrowing()
        Dim twoSegments As JwtDecodeResult = JwtDecoder.DecodeJwt(Base64Url(Header) & "." & Base64Url("{}"))
        ' With two segments, even the valid header comes back null.
        Assert.All({twoSegments.Header, twoSegments.Payload, twoSegments.Algorithm, twoSegments.Subject, twoSegments.Expire}, AddressOf Assert.Null)

        Dim payloadNotJson As JwtDecodeResult = JwtDecoder.DecodeJwt(Base64Url(Header) & "." & Base64Url("not json") & ".signature")
        Assert.Equal(Header, payloadNotJson.Header)
        Assert.Equal("not json", payloadNotJson.Payload)
        ' Algorithm stays null although the header parsed, so a payload that is not JSON leaves
        ' every claim null.
        Assert.All({payloadNotJson.Algorithm, payloadNotJson.Subject, payloadNotJson.Expire}, AddressOf Assert.Null)
    End Sub
End Class
