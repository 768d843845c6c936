Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

''' <summary>
'''   Signed token format "FP1.{type}.{payloadB64}.{signatureB64}" (B64 = Base64URL, without padding).
'''   The ECDSA signature (SHA-256, DER sequence) covers the string "FP1.{type}.{payloadB64}".
'''   Payload: camelCase JSON.
'''   <see cref="Peek"/> reads the payload without checking the signature.
''' </summary>
Public NotInheritable Class SignedToken
    Public Const Version As String = "FP1"
    ''' <summary>DoS cap (chars) before any Base64/JSON work.</summary>
    Public Const MaxLength As Integer = 65536

    Private Sub New()
    End Sub

    ''' <summary>Token string for <paramref name="type"/> and payload object.</summary>
    Public Shared Function Sign(type As String, payload As Object, key As ECDsa) As String
        ' Serializes by runtime type, so properties of a derived payload class are included.
        Dim payloadBytes As Byte() = JsonSerializer.SerializeToUtf8Bytes(payload, payload.GetType(), LicJson.Options)
        Dim head = Version & "." & type & "." & B64.Enc(payloadBytes)
        ' A type containing "." yields a token that SplitToken rejects, since it requires exactly
        ' four segments.
        Dim signature As Byte() = key.SignData(Encoding.ASCII.GetBytes(head), HashAlgorithmName.SHA256, DSASignatureFormat.Rfc3279DerSequence)
        Return head & "." & B64.Enc(signature)
    End Function

    ''' <summary>Payload lookup without signature check; Nothing on any format error.</summary>
    Public Shared Function Peek(Of T As Class)(token As String, type As String) As T
        Dim p = SplitToken(token, type)
        If p Is Nothing Then Return Nothing
        Try
            ' Only format, JSON and unsupported-type errors map to Nothing; other exceptions
            ' propagate.
            Return JsonSerializer.Deserialize(Of T)(Encoding.UTF8.GetString(B64.Dec(p(2))), LicJson.Options)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is NotSupportedException
            Return Nothing
        End Try
    End Function

    ''' <summary>Signature ok + payload deserializable, otherwise Nothing.</summary>
    Public Shared Function Verify(Of T As Class)(token As String, type As String, publicKey As Byte()) As T
        Dim p = SplitToken(token, type)
        If p Is Nothing OrElse publicKey Is Nothing Then Return Nothing
        Try
            Using ecKey = ECDsa.Create()
                Dim read As Integer
                ' The key must be DER SubjectPublicKeyInfo; malformed bytes throw
                ' CryptographicException, which yields Nothing.
                ecKey.ImportSubjectPublicKeyInfo(publicKey, read)
                ' Everything before the last dot is the signed head, the same string Sign built.
                Dim head = Encoding.ASCII.GetBytes(token.Substring(0, token.LastIndexOf("."c)))
                If Not ecKey.VerifyData(head, B64.Dec(p(3)), HashAlgorithmName.SHA256, DSASignatureFormat.Rfc3279DerSequence) _
                  Then Return Nothing
            End Using
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is CryptographicException
            Return Nothing
        End Try
        ' The payload is decoded only after a good signature; Nothing is still possible when it
        ' does not fit T.
        Return Peek(Of T)(token, type)
    End Function

    ''' <summary>Splits and checks length, segment count, version and type.</summary>
    Private Shared Function SplitToken(token As String, type As String) As String()
        If String.IsNullOrEmpty(token) OrElse token.Length > MaxLength Then Return Nothing
        Dim p = token.Split("."c)
        ' Version and type are compared ordinally and case-sensitively.
        If p.Length <> 4 OrElse p(0) <> Version OrElse p(1) <> type Then Return Nothing
        Return p
    End Function
End Class
