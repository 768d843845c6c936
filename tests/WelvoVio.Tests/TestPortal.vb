Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports WelvoVio.Licensing

''' <summary>
''' Test-Anbieter: erzeugt eigene Schlüssel (Haupt-, Aussteller-, Portalschlüssel), signiert damit
''' die Lizenz-Bausteine und spielt das Lizenzportal auf Loopback (HttpListener). Kein Schlüssel
''' verlässt den Test; nur der im Test gebaute Provider/Prüfer kennt ihn.
''' </summary>
Public NotInheritable Class TestPortal
    Implements IDisposable

    ''' <summary>
    ''' This is a fixed UTC reference point. Every key certificate from Cert is valid from one year
    ''' before T0 until three years after it.
    ''' </summary>
    Public Shared ReadOnly T0 As New Date(2025, 3, 1, 12, 0, 0, DateTimeKind.Utc)
    ''' <summary>Die einzige Lizenz-ID, die das Portal kennt.</summary>
    Public Const LicenseText As String = "0123-4567-89AB-CDEZ"
    Public Const SetupFile As String = "WelvoVio-Setup-2.0.0-0123456789abcdef.exe"

    ''' <summary>
    ''' Master signs the key certificates, the revocation lists and the tokens from Sign. Issuer
    ''' signs entitlements, and PortalKey signs activations, trials and time tokens.
    ''' </summary>
    Public ReadOnly Master As ECDsa = ECDsa.Create(ECCurve.NamedCurves.nistP256)
    Public ReadOnly Issuer As ECDsa = ECDsa.Create(ECCurve.NamedCurves.nistP256)
    Public ReadOnly PortalKey As ECDsa = ECDsa.Create(ECCurve.NamedCurves.nistP256)
    Public ReadOnly Url As String
    ''' <summary>Portaluhr fuer ausgestellte Bausteine.</summary>
    Public Property Now As Date = T0
    ''' <summary>Antwort auf v1/update.</summary>
    Public Property Update As String
    Public Property Address As String
    ''' <summary>Inhalt der Datei unter updates/.</summary>
    Public Property Setup As Byte() = Encoding.ASCII.GetBytes("MZ test setup")

    Private ReadOnly _listener As New HttpListener()

    ''' <summary>
    ''' Binding a TcpListener to port 0 lets the OS choose a free loopback port, which is then
    ''' handed to HttpListener. ServeAsync starts without being awaited and runs until Dispose.
    ''' </summary>
    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Url = $"http://127.0.0.1:{port}"
        _listener.Prefixes.Add(Url & "/")
        _listener.Start()
        Task.Run(AddressOf ServeAsync)
    End Sub

    ''' <summary>
    ''' A Provider carries only the master public key and the URL, so every token the portal returns
    ''' must chain back to Master.
    ''' </summary>
    Public Function Provider() As Provider
        Return New Provider With {.MasterPub = B64.Enc(Master.ExportSubjectPublicKeyInfo()), .PortalUrl = Url}
    End Function

    ''' <summary>
    ''' The kid is computed from the public key alone, so one key always yields the same kid.
    ''' </summary>
    Public Shared Function Kid(key As ECDsa) As String
        Return KeyCert.ComputeKid(key.ExportSubjectPublicKeyInfo())
    End Function

    Public Function Cert(key As ECDsa, role As String) As String
        Return SignedToken.Sign(DocType.KeyCert, New KeyCert With {.Kid = Kid(key), .Role = role,
            .Pub = B64.Enc(key.ExportSubjectPublicKeyInfo()), .FromAt = LicJson.ToUnix(T0.AddYears(-1)), .ToAt = LicJson.ToUnix(T0.AddYears(3))}, Master)
    End Function

    ''' <summary>Lizenz über 365 Tage, aktiviert zu <paramref name="at"/> auf <paramref name="device"/>.</summary>
    Public Function License(device As DeviceHashes, at As Date, Optional entitlementKey As ECDsa = Nothing) As LicenseFile
        ' The entitlement gives 365 days and must be redeemed within 30 days of at. Passing
        ' entitlementKey signs it with another key while its Kid still names Issuer.
        Return New LicenseFile With {
            .IssuerCert = Cert(Issuer, KeyRole.Issuer), .PortalCert = Cert(PortalKey, KeyRole.Portal),
            .Entitlement = SignedToken.Sign(DocType.Entitlement, New Entitlement With {.Lic = "WV-1.FPS", .Days = 365,
                .IssuedAt = LicJson.ToUnix(at), .RedeemByAt = LicJson.ToUnix(at.AddDays(30)), .Kid = Kid(Issuer)}, If(entitlementKey, Issuer)),
            .Activation = SignedToken.Sign(DocType.Activation, New Activation With {.Lic = "WV-1.FPS", .Device = device,
                .ActivatedAt = LicJson.ToUnix(at), .Kid = Kid(PortalKey)}, PortalKey)}
    End Function

    ''' <summary>
    ''' A trial file carries only the portal certificate and a trial grant, with no issuer
    ''' certificate and no entitlement.
    ''' </summary>
    Public Function Trial(device As DeviceHashes, at As Date) As LicenseFile
        Return New LicenseFile With {.PortalCert = Cert(PortalKey, KeyRole.Portal),
            .Trial = SignedToken.Sign(DocType.Trial, New TrialGrant With {.Device = device, .StartAt = LicJson.ToUnix(at), .Kid = Kid(PortalKey)}, PortalKey)}
    End Function

    ''' <summary>
    ''' This builds a revocation list with Seq 1 that names exactly the kid of the given key.
    ''' </summary>
    Public Function Revoked(key As ECDsa) As String
        Return SignedToken.Sign(DocType.Revocations, New Revocations With {.Seq = 1, .Kids = New List(Of String) From {Kid(key)}}, Master)
    End Function

    ''' <summary>
    ''' Size and hash are taken from the current Setup bytes. Passing hash replaces the computed
    ''' SHA-256 with the given value.
    ''' </summary>
    Public Function Manifest(version As String, Optional hash As String = Nothing) As UpdateManifest
        Return New UpdateManifest With {.Version = version, .File = SetupFile, .Size = Setup.Length,
            .Sha256 = If(hash, Convert.ToHexString(SHA256.HashData(Setup)).ToLowerInvariant())}
    End Function

    ''' <summary>
    ''' Any payload under any document type is signed here with the master key.
    ''' </summary>
    Public Function Sign(type As String, payload As Object) As String
        Return SignedToken.Sign(type, payload, Master)
    End Function

    ''' <summary>
    ''' The loop ends when Dispose closes the listener, because the pending GetContextAsync then
    ''' throws one of the two caught exception types.
    ''' </summary>
    Private Async Function ServeAsync() As Task
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = Await _listener.GetContextAsync()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            Dim status = 200, body As Object = Nothing
            Dim path = ctx.Request.Url.AbsolutePath
            ' Endungen statt ganzer Pfade: auch eine signierte neue Portal-Adresse mit Unterpfad landet hier.
            If path.EndsWith("/v1/trial") OrElse path.EndsWith("/v1/activate") Then
                Dim req = JsonDocument.Parse(New IO.StreamReader(ctx.Request.InputStream).ReadToEnd()).RootElement
                Dim device = req.GetProperty("device").Deserialize(Of DeviceHashes)(LicJson.Options)
                Dim auth As JsonElement
                Dim f As LicenseFile = Nothing
                If path.EndsWith("/v1/trial") Then
                    ' A trial is issued for any device without authentication, using the portal
                    ' clock Now.
                    f = Trial(device, Now)
                ElseIf req.TryGetProperty("auth", auth) AndAlso auth.GetString() = LicenseId.AuthSecret(LicenseId.Normalize(LicenseText)) Then
                    f = License(device, Now)
                Else
                    status = 404 : body = New With {.[Error] = "unknown_license"}
                End If
                If f IsNot Nothing Then
                    ' The time token returns the client's nonce together with the portal clock,
                    ' signed by PortalKey.
                    f.Time = SignedToken.Sign(DocType.Time, New ServerTime With {.At = LicJson.ToUnix(Now),
                        .Nonce = req.GetProperty("nonce").GetString(), .Kid = Kid(PortalKey)}, PortalKey)
                    body = f
                End If
            ElseIf path.EndsWith("/v1/update") Then
                ' The reply simply echoes the Update and Address properties that the test set.
                body = New PortalClient.UpdateInfo With {.Update = Update, .Address = Address}
            ElseIf path.EndsWith("/updates/" & SetupFile) Then
                ' The setup bytes are sent raw instead of as JSON.
                body = Setup
            Else
                status = 404 : body = New With {.[Error] = "not_found"}
            End If
            ' Serializing with the runtime type keeps every property of the anonymous error
            ' objects and of the LicenseFile.
            Dim bytes = If(TypeOf body Is Byte(), CType(body, Byte()), JsonSerializer.SerializeToUtf8Bytes(body, body.GetType(), LicJson.Options))
            ctx.Response.StatusCode = status
            ' ContentLength64 has to be set before anything is written to the output stream.
            ctx.Response.ContentLength64 = bytes.Length
            Await ctx.Response.OutputStream.WriteAsync(bytes)
            ctx.Response.Close()
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener makes the pending GetContextAsync fail, which ends the ServeAsync
        ' loop.
        _listener.Close()
    End Sub
End Class
