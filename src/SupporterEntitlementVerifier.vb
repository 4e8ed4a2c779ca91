' Checks a signed JWT-style string against one embedded RSA public key, the expected account and
' connection identifiers, and a supplied current time, and returns whether every check passed
' along with the expiry time. TryValidate drives the whole path: it splits the text into three
' segments and decodes each with DecodeBase64Url. It then checks the header, verifies the
' signature over the original encoded text, and only after that parses and checks the claims.
' HasUniqueObjectProperties and ReadString enforce strict JSON shape on both objects. The class
' holds no mutable state and cannot be instantiated.
Option Strict Off
Option Explicit On

Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

Public NotInheritable Class SupporterEntitlementVerifier
    ''' <summary>
    ''' The header "kid" must match this text exactly, or the token is rejected.
    ''' </summary>
    Private Const KeyId As String = "tallevik-20261024-v1"
    ''' <summary>
    ''' Imported into a fresh RSA instance on every TryValidate call, so no key object is shared
    ''' between calls.
    ''' </summary>
    Private Shared ReadOnly PublicKeyPem As String = String.Join(vbLf, {
        "-----BEGIN PUBLIC KEY-----",
        "MIIBojANBgkqhkiG9w0BAQEFAAOCAY8AMIIBigKCAYEAza70abOhObavQP91EPLI",
        "KBqEXfA3ObiN1WVJ8dU9mYyqY/31Xa9IpQS3behvG+g0KdbWaHMnIkzfTjWq9IpR",
        "bqNPutBUiXFdcV9fw2Atx/NE5+qj1OHtiX335YEoBfnH8Vcgy5oHny9PyniN4VzZ",
        "FcM0q3pbRzuSeFPFzj/Vd4TSswaT/nAC0bRFN4WiCK06CZiL05iUD8SAWd81sww3",
        "RoDFPzNaUcATKt+PdbSLM+hhdEptRE0SnJrlUK6ab8GhPbBUJQrW10XjU2Dty9k4",
        "Ft1hip0DR1oZKUB3IU8/Ebg3g4LvYeJHCao6rH/jBYPFRNV86SUNXq9WRU1WMcui",
        "RvF+zkHCNH1wJNGLI9b4LP9k7mkqhbxvonWXqpH0RVIXv+gmEzRfzz5QLJNLpU5F",
        "tK0ZScszrUIvTvKA8Up70yP066jv6dIn2ftX0EuwgzKA/PTigLiZKWHaQkeTb5xc",
        "bpWmes5lzgYo3fuQ5igZAOq0ixdfmjj36G/8KAscIrDdAgMBAAE=",
        "-----END PUBLIC KEY-----"
    })

    ''' <summary>
    ''' TryValidate checks this first and rejects everything when it is False.
    ''' </summary>
    Public Shared ReadOnly Property IsConfigured As Boolean
        Get
            Return KeyId <> "" AndAlso PublicKeyPem <> ""
        End Get
    End Property

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True only when every check passes; every False path leaves expiresAtUtc at MinValue,
    ''' because it is assigned only just before returning True.
    ''' </summary>
    Public Shared Function TryValidate(signedEntitlement As String,
                                       expectedAccountId As String,
                                       expectedConnectionId As String,
                                       utcNow As DateTimeOffset,
                                       ByRef expiresAtUtc As DateTimeOffset) As Boolean
        expiresAtUtc = DateTimeOffset.MinValue
        If Not IsConfigured Then Return False
        ' The 8192-character cap is applied before any splitting or decoding work.
        If String.IsNullOrEmpty(signedEntitlement) OrElse signedEntitlement.Length > 8192 OrElse
           String.IsNullOrEmpty(expectedAccountId) OrElse String.IsNullOrEmpty(expectedConnectionId) Then
            Return False
        End If

        Try
            ' Input such as "a.b" or "a.b.c.d" fails here; an empty segment such as "a..c" makes
            ' DecodeBase64Url throw FormatException, which the Catch turns into False.
            Dim parts = signedEntitlement.Split("."c)
            If parts.Length <> 3 Then Return False

            Dim headerBytes = DecodeBase64Url(parts(0))
            Dim payloadBytes = DecodeBase64Url(parts(1))
            Dim signatureBytes = DecodeBase64Url(parts(2))

            Using headerJson = JsonDocument.Parse(headerBytes)
                Dim header = headerJson.RootElement
                ' ReadString returns Nothing for a missing or non-string member, so a value like
                ' {"alg":1} fails the comparison; any "crit" member rejects the token whatever its
                ' value.
                If Not HasUniqueObjectProperties(header) OrElse
                   ReadString(header, "alg") <> "RS256" OrElse
                   ReadString(header, "typ") <> "JWT" OrElse
                   ReadString(header, "kid") <> KeyId OrElse
                   header.TryGetProperty("crit", Nothing) Then
                    Return False
                End If
            End Using

            ' The signature covers the ASCII bytes of the received header and payload text joined
            ' by a dot, not re-serialized JSON, and the payload is parsed only after the signature
            ' verifies. ASCII is exact here because DecodeBase64Url has already limited both
            ' segments to base64url characters.
            Using publicKey = RSA.Create()
                publicKey.ImportFromPem(PublicKeyPem)
                Dim signingInput = Encoding.ASCII.GetBytes(parts(0) & "." & parts(1))
                If Not publicKey.VerifyData(signingInput, signatureBytes, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then
                    Return False
                End If
            End Using

            Using claimsJson = JsonDocument.Parse(payloadBytes)
                Dim claims = claimsJson.RootElement
                ' The sub and connection_id claims are compared ordinally, so "Abc" and "abc"
                ' differ; jti must be a non-empty string.
                If Not HasUniqueObjectProperties(claims) OrElse
                   ReadString(claims, "iss") <> "https://publisher.example" OrElse
                   ReadString(claims, "aud") <> "tallevik" OrElse
                   ReadString(claims, "entitlement") <> "supporter" OrElse
                   Not String.Equals(ReadString(claims, "sub"), expectedAccountId, StringComparison.Ordinal) OrElse
                   Not String.Equals(ReadString(claims, "connection_id"), expectedConnectionId, StringComparison.Ordinal) OrElse
                   String.IsNullOrEmpty(ReadString(claims, "jti")) Then
                    Return False
                End If

                Dim issuedAtProperty As JsonElement
                Dim expiresAtProperty As JsonElement
                Dim issuedAtUnix As Long
                Dim expiresAtUnix As Long
                ' TryGetInt64 fails for strings, fractions such as 1.5 and values beyond Int64, so
                ' those reject the token.
                If Not claims.TryGetProperty("iat", issuedAtProperty) OrElse
                   Not claims.TryGetProperty("exp", expiresAtProperty) OrElse
                   Not issuedAtProperty.TryGetInt64(issuedAtUnix) OrElse
                   Not expiresAtProperty.TryGetInt64(expiresAtUnix) Then
                    Return False
                End If

                ' Out-of-range seconds make FromUnixTimeSeconds throw ArgumentOutOfRangeException,
                ' an ArgumentException the Catch turns into False.
                Dim issuedAt = DateTimeOffset.FromUnixTimeSeconds(issuedAtUnix)
                Dim expiresAt = DateTimeOffset.FromUnixTimeSeconds(expiresAtUnix)
                ' The lifetime must be exactly 72 hours, i.e. exp = iat + 259200 seconds. With iat
                ' = 1000 and exp = 260200, a utcNow of 910 is accepted (iat is within two minutes
                ' ahead), and a utcNow of 260200 is rejected because the expiry instant itself
                ' counts as expired.
                If expiresAt <> issuedAt.AddHours(72) OrElse
                   issuedAt > utcNow.AddMinutes(2) OrElse
                   utcNow >= expiresAt Then
                    Return False
                End If

                expiresAtUtc = expiresAt
                Return True
            End Using
        Catch ex As Exception When TypeOf ex Is CryptographicException OrElse
                                   TypeOf ex Is FormatException OrElse
                                   TypeOf ex Is JsonException OrElse
                                   TypeOf ex Is InvalidOperationException OrElse
                                   TypeOf ex Is ArgumentException OrElse
                                   TypeOf ex Is OverflowException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing rather than throwing, so every caller's comparison against expected text
    ''' simply fails.
    ''' </summary>
    Private Shared Function ReadString(value As JsonElement, name As String) As String
        Dim [property] As JsonElement
        If Not value.TryGetProperty(name, [property]) OrElse [property].ValueKind <> JsonValueKind.String Then Return Nothing
        Return [property].GetString()
    End Function

    ''' <summary>
    ''' Rejects non-object roots and repeated member names, compared ordinally, so each checked
    ''' member has exactly one value to read.
    ''' </summary>
    Private Shared Function HasUniqueObjectProperties(value As JsonElement) As Boolean
        If value.ValueKind <> JsonValueKind.Object Then Return False
        Dim names As New HashSet(Of String)(StringComparer.Ordinal)
        For Each [property] In value.EnumerateObject()
            If Not names.Add([property].Name) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Accepts only unpadded, canonical base64url made of A-Z, a-z, 0-9, "-" and "_", and throws
    ''' FormatException for anything else.
    ''' </summary>
    Private Shared Function DecodeBase64Url(value As String) As Byte()
        If String.IsNullOrEmpty(value) Then Throw New FormatException()
        For Each character As Char In value
            If Not ((character >= "A"c AndAlso character <= "Z"c) OrElse
                    (character >= "a"c AndAlso character <= "z"c) OrElse
                    (character >= "0"c AndAlso character <= "9"c) OrElse
                    character = "-"c OrElse
                    character = "_"c) Then
                Throw New FormatException()
            End If
        Next
        Dim base64 = value.Replace("-"c, "+"c).Replace("_"c, "/"c)
        ' Restores padding: length 6 gets (4 - 2) Mod 4 = 2 "=" characters and length 8 gets 0.
        ' Length 5 gets 3, which FromBase64String rejects.
        base64 &= New String("="c, (4 - (base64.Length Mod 4)) Mod 4)
        Dim bytes = Convert.FromBase64String(base64)
        ' The round trip rejects non-canonical text. "QR" decodes to the same byte as "QQ" but
        ' re-encodes as "QQ", so it does not match and is refused.
        If Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c) <> value Then
            Throw New FormatException()
        End If
        Return bytes
    End Function
End Class
