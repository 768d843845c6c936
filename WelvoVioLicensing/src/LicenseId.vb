''' <summary>
''' Generates, parses and uses license IDs made of 15 random characters from a 32-symbol alphabet
''' plus a Luhn mod 32 check character, shown as four hyphenated groups of four. Normalize turns
''' typed input back into the bare 16-character form that the other methods expect. That form is the
''' input keying material from which HKDF derives separate secrets for portal authentication and for
''' encrypting the licensee name.
''' </summary>
Public NotInheritable Class LicenseId
    Private Const RandomLength As Integer = 15
    ''' <summary>
    ''' Leaves out I, L, O and U, so Normalize can map the look-alike letters onto digits without
    ''' ambiguity.
    ''' </summary>
    Public Const Alphabet As String = "0123456789ABCDEFGHJKMNPQRSTVWXYZ"

    Private Sub New()
    End Sub

    Public Shared Function Create() As String
        Dim sb = New System.Text.StringBuilder()
        For i = 1 To RandomLength
            sb.Append(Alphabet(System.Security.Cryptography.RandomNumberGenerator.GetInt32(Alphabet.Length)))
        Next
        Dim randomPart = sb.ToString()
        ' Example: 15 random characters plus 1 check character give 16, which Format prints as
        ' XXXX-XXXX-XXXX-XXXX.
        Return Format(randomPart & CheckChar(randomPart))
    End Function

    ''' <summary>
    ''' Returns Nothing for any character outside the alphabet, a length other than 16 or a wrong
    ''' check character. Otherwise it returns the ungrouped uppercase ID.
    ''' </summary>
    Public Shared Function Normalize(input As String) As String
        If input Is Nothing Then Return Nothing

        Dim sb = New System.Text.StringBuilder()
        ' Case is folded first so that lowercase o, i and l are also mapped to digits.
        For Each ch In input.ToUpperInvariant()
            If ch = "-"c OrElse Char.IsWhiteSpace(ch) Then Continue For

            Select Case ch
                Case "O"c
                    ch = "0"c
                Case "I"c, "L"c
                    ch = "1"c
            End Select

            If Alphabet.IndexOf(ch) < 0 Then Return Nothing
            sb.Append(ch)
        Next

        Dim result = sb.ToString()
        If result.Length <> RandomLength + 1 Then Return Nothing
        Return If(CheckChar(result.Substring(0, RandomLength)) = result(RandomLength), result, Nothing)
    End Function

    Public Shared Function Format(normalized As String) As String
        ' Integer division drops any trailing characters beyond the last full group of four, so
        ' only lengths that are multiples of 4 round-trip.
        Return String.Join("-", System.Linq.Enumerable.Range(0, normalized.Length \ 4).Select(Function(i) normalized.Substring(i * 4, 4)))
    End Function

    ''' <summary>
    ''' Luhn mod 32 works from the rightmost character, doubling every second value and summing its
    ''' base-32 digits. Example: for "Z" (index 31), doubling gives 62, and 62\32 + 62 mod 32 = 1 +
    ''' 30 = 31, so the check is (32 - 31) mod 32 = 1, giving '1'.
    ''' </summary>
    Private Shared Function CheckChar(s As String) As Char
        Dim n = Alphabet.Length
        Dim sum = 0
        Dim factor = 2
        For i = s.Length - 1 To 0 Step -1
            Dim addend = factor * Alphabet.IndexOf(s(i))
            sum += addend \ n + addend Mod n
            factor = If(factor = 2, 1, 2)
        Next
        ' The outer Mod maps a sum that is a multiple of 32 to index 0 instead of 32.
        Return Alphabet((n - sum Mod n) Mod n)
    End Function

    ''' <summary>
    ''' The purpose string goes into HKDF's info field, so "auth" and "name" give unrelated 32-byte
    ''' keys from the same ID.
    ''' </summary>
    Private Shared Function Derive(normalized As String, purpose As String) As Byte()
        Dim salt = System.Text.Encoding.ASCII.GetBytes("WelvoVio.LicenseId.v1")
        Dim info = System.Text.Encoding.ASCII.GetBytes(purpose)
        Return System.Security.Cryptography.HKDF.DeriveKey(
            System.Security.Cryptography.HashAlgorithmName.SHA256,
            System.Text.Encoding.ASCII.GetBytes(normalized), 32, salt, info)
    End Function

    Public Shared Function AuthSecret(normalized As String) As String
        Return B64.Enc(Derive(normalized, "auth"))
    End Function

    ''' <summary>
    ''' Hashes the same secret that AuthSecret returns. Whoever holds this 64-character lowercase
    ''' hex value can check a presented secret by hashing it, without storing the secret itself.
    ''' </summary>
    Public Shared Function PortalHash(normalized As String) As String
        Return System.Convert.ToHexString(
            System.Security.Cryptography.SHA256.HashData(Derive(normalized, "auth"))).ToLowerInvariant()
    End Function

    Public Shared Function EncryptName(normalized As String, name As String) As String
        Dim data = System.Text.Encoding.UTF8.GetBytes(name)
        Dim nonce = System.Security.Cryptography.RandomNumberGenerator.GetBytes(12)
        Dim tag As Byte() = New Byte(15) {}
        Dim cipher As Byte() = New Byte(data.Length - 1) {}
        Using gcm = New System.Security.Cryptography.AesGcm(Derive(normalized, "name"), 16)
            gcm.Encrypt(nonce, data, cipher, tag)
        End Using
        ' Layout is nonce (12 bytes), then tag (16), then ciphertext. DecryptName slices at
        ' exactly these offsets. A fresh random nonce makes each call give different output.
        Return B64.Enc(System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Concat(System.Linq.Enumerable.Concat(nonce, tag), cipher)))
    End Function

    Public Shared Function DecryptName(normalized As String, encrypted As String) As String
        If String.IsNullOrEmpty(encrypted) OrElse String.IsNullOrEmpty(normalized) Then Return Nothing
        Try
            Dim blob = B64.Dec(encrypted)
            ' 28 bytes is the nonce plus the tag, so an empty name still decrypts. A wrong ID or
            ' altered data fails the tag check and returns Nothing.
            If blob.Length < 28 Then Return Nothing
            Dim cipher = System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Skip(blob, 28))
            Dim plain = New Byte(cipher.Length - 1) {}
            Using gcm = New System.Security.Cryptography.AesGcm(Derive(normalized, "name"), 16)
                gcm.Decrypt(System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Take(blob, 12)), cipher,
                            System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Take(System.Linq.Enumerable.Skip(blob, 12), 16)), plain)
            End Using
            Return System.Text.Encoding.UTF8.GetString(plain)
        Catch ex As FormatException
            Return Nothing
        Catch ex As System.Security.Cryptography.CryptographicException
            Return Nothing
        End Try
    End Function
End Class
