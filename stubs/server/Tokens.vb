' Stand-in for the Nexus web API server: issues and checks the JWT-shaped session tokens
' (header.claims.signature, base64url JSON claims, HMAC-SHA256 signature with a per-run key).
Imports System.Security.Cryptography

Public Class TokenIssuer
    Private ReadOnly _key As Byte() = New Byte(31) {}

    ''' <summary>
    ''' Seconds until a token expires. The client renews one minute before "exp" and keeps the
    ''' wait in an Int32 of milliseconds, so this must stay above 60 and below about 24 days.
    ''' </summary>
    Public Property LifetimeSeconds As Integer = 3600

    Public Sub New()
        Using rng = RandomNumberGenerator.Create()
            rng.GetBytes(_key)
        End Using
    End Sub

    Public Function Issue(user As UserRecord) As String
        Dim header As New JObject From {{"alg", "HS256"}, {"typ", "JWT"}}
        Dim nowSeconds As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
        Dim claims As New JObject From {
            {"userId", user.userId},
            {"DisplayName", user.DisplayName},
            {"email", user.email},
            {"role", user.role},
            {"status", user.status},
            {"forcePasswordChange", user.forcePasswordChange},
            {"iat", nowSeconds},
            {"exp", nowSeconds + LifetimeSeconds}
        }
        Dim unsigned As String = Base64Url(Encoding.UTF8.GetBytes(header.ToString(Formatting.None))) & "." &
                                 Base64Url(Encoding.UTF8.GetBytes(claims.ToString(Formatting.None)))
        Return unsigned & "." & Sign(unsigned)
    End Function

    ''' <summary>
    ''' Returns the claims of a token signed by this server and not yet expired, or Nothing.
    ''' </summary>
    Public Function Validate(token As String) As JObject
        If String.IsNullOrEmpty(token) Then Return Nothing
        Dim parts = token.Split("."c)
        If parts.Length <> 3 Then Return Nothing
        If Sign(parts(0) & "." & parts(1)) <> parts(2) Then Return Nothing
        Try
            Dim claims = JObject.Parse(Encoding.UTF8.GetString(FromBase64Url(parts(1))))
            If CLng(claims("exp")) <= DateTimeOffset.UtcNow.ToUnixTimeSeconds() Then Return Nothing
            Return claims
        Catch
            Return Nothing
        End Try
    End Function

    Private Function Sign(unsigned As String) As String
        Using hmac As New HMACSHA256(_key)
            Return Base64Url(hmac.ComputeHash(Encoding.ASCII.GetBytes(unsigned)))
        End Using
    End Function

    Private Shared Function Base64Url(bytes As Byte()) As String
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    Private Shared Function FromBase64Url(text As String) As Byte()
        Dim s = text.Replace("-"c, "+"c).Replace("_"c, "/"c)
        Return Convert.FromBase64String(s.PadRight(s.Length + (4 - s.Length Mod 4) Mod 4, "="c))
    End Function
End Class
