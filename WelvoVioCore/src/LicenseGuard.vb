' Keeps the license record as JSON in the home folder and turns it into a status. It does this by
' giving the verifier the stored license file, the device hashes, the clock and the last-seen time
' from the time store. Trial and activation requests run RequireUsableDevice first, then send a
' fresh nonce to the portal, then pass the reply to Apply. Apply saves the merged file only when
' the verifier accepts it. Imported files and address tokens are merged the same way, and the
' address with the higher sequence number is kept. Methods that need the license call Load every
' time instead of caching it, so they see the last saved state.
Imports System.Threading
Imports WelvoVio.Licensing

''' <summary>Eintrittspunkt fuer die Lizenz auf dem Arbeitsplatz: Anbieter-Bausteine, Geraet, Zeitablage und Zustandsauswertung verbinden. Die eigentlichen Pruefungen sitzen in den Lizenzierungsbausteinen; hier wird verdrahtet, nichts nachgerechnet.</summary>
Public Class LicenseGuard

    ''' <summary>Name der Lizenzdatei.</summary>
    Public Const FileName As String = "license.json"

    Private ReadOnly _path As String
    Private ReadOnly _provider As Provider
    Private ReadOnly _time As ITimeStore
    ''' <summary>
    ''' The fingerprint is read on first access only, so methods that never touch _device, such as
    ''' Load, Describe or PortalUrl, do not trigger DeviceIdentity.Read.
    ''' </summary>
    Private ReadOnly _device As Lazy(Of DeviceInfo)
    Private ReadOnly _verifier As LicenseVerifier

    ''' <summary>Fuer Tests verschiebbar; sonst die Systemuhr (UTC).</summary>
    Public Property Clock As Func(Of Date) = Function() Date.UtcNow

    ''' <param name="device">Nur Tests: ein festgelegtes Geraet statt des Fingerabdrucks dieses Rechners.</param>
    Public Sub New(Optional folder As String = Nothing, Optional provider As Provider = Nothing, Optional time As ITimeStore = Nothing, Optional device As DeviceInfo = Nothing)
        ' When no folder is given, the file lives in AppPaths.HomeDirectory.
        _path = IO.Path.Combine(If(folder, AppPaths.HomeDirectory), FileName)
        _provider = If(provider, Licensing.Provider.Current)
        _time = If(time, New RegistryTimeStore())
        ' A device passed to the constructor is captured by the lambda and replaces the
        ' fingerprint of this machine.
        _device = New Lazy(Of DeviceInfo)(Function() If(device, DeviceIdentity.Read()))
        ' The verifier is built even when MasterKey returns Nothing; Evaluate tests for that case
        ' before it runs any check.
        _verifier = New LicenseVerifier(_provider.MasterKey())
    End Sub

    ''' <summary>Der Anbieterbaustein.</summary>
    Public ReadOnly Property Provider As Provider
        Get
            Return _provider
        End Get
    End Property

    ''' <summary>Der Pruefer zum Anbieterbaustein.</summary>
    Public ReadOnly Property Verifier As LicenseVerifier
        Get
            Return _verifier
        End Get
    End Property

    ''' <summary>Ablageort der Lizenzdatei.</summary>
    Public ReadOnly Property FilePath As String
        Get
            Return _path
        End Get
    End Property

    ''' <summary>Lizenz laden; ohne Datei oder bei unlesbarem Inhalt leere Sicht. Ist die Datei gerade gesperrt, wird kurz gewartet und bis zu fuenfmal versucht.</summary>
    Public Function Load() As LicenseData
        ' An IOException on attempts 1 to 4 waits 50 ms and tries again, which is about 200 ms of
        ' waiting in total. An IOException on the fifth attempt goes to the second Catch and
        ' yields an empty record.
        For attempt = 1 To 5
            Try
                If Not IO.File.Exists(_path) Then Return New LicenseData()
                ' A JSON literal null deserializes to Nothing and also yields an empty record.
                Dim d = Text.Json.JsonSerializer.Deserialize(Of LicenseData)(IO.File.ReadAllText(_path), LicJson.Options)
                If d IsNot Nothing Then
                    ' A missing File member is filled in, so callers can read d.File without a
                    ' null check.
                    If d.File Is Nothing Then d.File = New LicenseFile()
                    Return d
                End If
                Return New LicenseData()
            Catch ex As IO.IOException When attempt < 5
                Thread.Sleep(50)
            Catch ex As Exception When TypeOf ex Is Text.Json.JsonException OrElse
                    TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Return New LicenseData()
            End Try
        Next
        Return New LicenseData()
    End Function

    ''' <summary>Lizenz ersetzen. Unteilbar schreiben.</summary>
    Private Sub Save(d As LicenseData)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(_path))
        ' The temporary file sits next to the target and has a random suffix, so two concurrent
        ' saves never share a temporary file. The Move with overwrite then replaces license.json
        ' in one step.
        Dim tmp = _path & "." & Guid.NewGuid().ToString("N") & ".tmp"
        IO.File.WriteAllText(tmp, Text.Json.JsonSerializer.Serialize(d, LicJson.Options))
        IO.File.Move(tmp, _path, True)
    End Sub

    ''' <summary>Aufgerufen, nachdem der Datenschutzhinweis zur Kenntnis genommen ist.</summary>
    Public Sub AcceptPrivacy()
        Dim d = Load()
        ' Only the first acceptance is recorded; later calls neither change the timestamp nor
        ' write the file.
        If Not d.PrivacyAt.HasValue Then
            d.PrivacyAt = LicJson.ToUnix(Clock.Invoke())
            Save(d)
        End If
    End Sub

    ''' <summary>Lizenzzustand an genau diesem Gerät.</summary>
    Public Function Evaluate() As LicenseStatus
        ' Without a master key nothing can be verified, so the result is Invalid no matter what
        ' the file holds.
        If _provider.MasterKey() Is Nothing
            Return New LicenseStatus With {.State = LicenseState.Invalid, .Reason = "Kein Hauptschluessel eingebaut"}
        End If
        Return Check(Load().File)
    End Function

    Private Function Check(f As LicenseFile) As LicenseStatus
        ' Item1 is the stored last-seen time. It is Nothing when the store is empty or cannot be
        ' read.
        Return _verifier.Check(f, _device.Value.Hashes, Clock.Invoke(), _time.Read().Item1)
    End Function

    ''' <summary>Die zuletzt gesehene Zeit fortschreiben. Eine vom Portal bestaetigte, neuere Serverzeit geht vor.</summary>
    Public Sub TouchTime()
        Dim now = Clock.Invoke()
        ' The store returns a pair: Item1 is the last-seen date and Item2 is the last accepted
        ' server time in Unix seconds.
        Dim store = _time.Read()
        Dim tm = _verifier.VerifyTime(Load().File)
        ' A verified time token is used only when it is newer than the server time already stored.
        If tm IsNot Nothing AndAlso tm.At > store.Item2 Then
            Dim portalAt = LicJson.FromUnix(tm.At)
            ' The last-seen time becomes now if now lies after the portal time by less than 400
            ' days, otherwise the portal time. Example with portal time T: now = T+9 days stores
            ' now; now = T−1 day stores T; now = T+500 days stores T.
            _time.Write(If(now > portalAt AndAlso now - portalAt < TimeSpan.FromDays(400), now, portalAt), tm.At)
            Return
        End If
        ' Without a newer token, the last-seen time only moves forward. It is written when nothing
        ' is stored yet or when now is later than the stored value.
        If Not store.Item1.HasValue OrElse now > store.Item1.Value Then
            _time.Write(now, store.Item2)
        End If
    End Sub

    ''' <summary>Der im Ticketshop angegebene Firmenname.</summary>
    Public Function CustomerName() As String
        Dim d = Load()
        ' When Peek yields no entitlement, the null-conditional passes Nothing as the encrypted
        ' name.
        Return LicenseId.DecryptName(SecretProtector.Unprotect(d.IdProtected), SignedToken.Peek(Of Entitlement)(d.File.Entitlement, "ent")?.NameEnc)
    End Function

    Public Function CreateOrder(version As Version) As OrderMail
        ' Reads the file three times, through Evaluate, CustomerName and Load. The ID is passed as
        ' stored, and OrderMail normalizes it again.
        Return OrderMail.Create(Evaluate(), CustomerName(), SecretProtector.Unprotect(Load().IdProtected), _provider, version)
    End Function

    ''' <summary>Ist eine Lizenz-ID hinterlegt?</summary>
    Public Function HasLicenseId() As Boolean
        Return Not String.IsNullOrEmpty(SecretProtector.Unprotect(Load().IdProtected))
    End Function

    ''' <summary>Anzeigetext zu einem Lizenzzustand.</summary>
    Public Shared Function Describe(s As LicenseStatus) As String
        ' A status without Until leaves until as Nothing, which an interpolation turns into empty
        ' text.
        Dim until As String = If(s.Until, Nothing)?.ToLocalTime().ToString("dd.MM.yyyy")
        ' DaysLeft 1 gives "noch 1 Tag"; 0 or 3 give "noch 0 Tage" and "noch 3 Tage".
        Dim days = If(s.DaysLeft = 1, "noch 1 Tag", $"noch {s.DaysLeft} Tage")
        Select Case s.State
            Case LicenseState.Valid : Return $"Lizenz gültig bis {until}"
            Case LicenseState.ExpiringSoon : Return $"Lizenz läuft am {until} ab ({days})"
            Case LicenseState.Trial : Return $"Testphase bis {until} ({days})"
            Case LicenseState.TrialExpired : Return "Die Testphase ist abgelaufen"
            ' Grace must carry Until, because .Value is read. Search stays possible for 14 days
            ' after it.
            Case LicenseState.Grace : Return $"Lizenz am {until} abgelaufen. Die Indexierung ist angehalten, die Suche ist noch bis {s.Until.Value.AddDays(14).ToLocalTime():dd.MM.yyyy} möglich"
            Case LicenseState.Expired : Return $"Lizenz am {until} abgelaufen"
            Case LicenseState.WrongDevice : Return "Die Lizenz gehört zu einem anderen PC"
            Case LicenseState.ClockTampered : Return "Die Uhr dieses PCs wurde zurückgestellt. Bitte die Uhrzeit korrigieren und danach die Lizenz online abrufen"
            Case LicenseState.Invalid : Return "Die Lizenz ist ungültig"
            ' Covers None and any state not listed above.
            Case Else : Return "WelvoVio ist noch nicht lizenziert"
        End Select
    End Function

    ''' <summary>Liefert die in der Einstellung hinterlegte Portal-Anschrift, falls eine gesetzt ist.</summary>
    Public Property PortalOverride As Func(Of String)

    Public Function DefaultPortalUrl() As String
        ' A verified address token from the license file wins; otherwise the provider's built-in
        ' portal URL is used.
        Return If(_verifier.VerifyAddress(Load().File.Address)?.Url, _provider.PortalUrl)
    End Function

    ''' <summary>Die diesmal zu verwendende Portal-Anschrift. Eine nicht zugelassene Anschrift aus der Einstellung wird nicht verwendet.</summary>
    Public Function PortalUrl() As String
        Dim cfg = PortalOverride?.Invoke()
        ' The override counts only when it is non-blank and allowed. Surrounding spaces are
        ' removed, and TrimEnd strips every trailing slash, so a value ending in "//" loses both.
        Return If(Not String.IsNullOrWhiteSpace(cfg) AndAlso PortalClientBase.IsAllowedUrl(cfg), cfg.Trim().TrimEnd("/"c), DefaultPortalUrl())
    End Function

    Private Sub RequireUsableDevice()
        ' The checks run in this order: privacy acceptance, then virtual machine, then at least
        ' two hashes. Each one throws before any portal request is made.
        If Not Load().PrivacyAt.HasValue Then Throw New InvalidOperationException("Bitte zuerst den Datenschutzhinweis zur Kenntnis nehmen.")
        If _device.Value.IsVirtual Then Throw New InvalidOperationException("WelvoVio kann in virtuellen Maschinen nicht lizenziert werden. Bitte an den Anbieter wenden.")
        If _device.Value.Hashes.Count() < 2 Then Throw New PortalException("device_unusable", Nothing)
    End Sub

    ''' <summary>Mit hinterlegter Lizenz-ID die Lizenz abrufen, sonst die Testphase anfordern.</summary>
    Public Function RefreshAsync() As Task(Of LicenseStatus)
        Dim id = SecretProtector.Unprotect(Load().IdProtected)
        ' With a stored ID the license is fetched by activation; without one a trial is requested.
        Return If(Not String.IsNullOrEmpty(id), ActivateAsync(id), StartTrialAsync())
    End Function

    Private Shared Function NewNonce() As String
        ' A new nonce is made for each request, so Apply can tie the returned time token to
        ' exactly this call.
        Return B64.Enc(Security.Cryptography.RandomNumberGenerator.GetBytes(18))
    End Function

    ''' <summary>Die Antwort des Portals pruefen und uebernehmen. Die Serverzeit gilt nur mit der eigenen Nonce, das Adress-Stueck nur, wenn es neuer ist.</summary>
    Private Function Apply(f As LicenseFile, nonce As String, id As String) As LicenseStatus
        Dim d = Load()
        ' The candidate starts from the stored file. The portal certificate always comes from the
        ' reply, and trial and revocations come from the reply only when it carries them.
        Dim n As New LicenseFile() With {.Entitlement = d.File.Entitlement, .Activation = d.File.Activation, .IssuerCert = d.File.IssuerCert,
                             .Trial = If(f.Trial, d.File.Trial), .PortalCert = f.PortalCert, .Revocations = If(f.Revocations, d.File.Revocations),
                             .Address = d.File.Address, .Time = d.File.Time}
        ' Entitlement, activation and issuer certificate are replaced together, and only when the
        ' reply contains an entitlement.
        If Not String.IsNullOrEmpty(f.Entitlement) Then
            n.Entitlement = f.Entitlement : n.Activation = f.Activation : n.IssuerCert = f.IssuerCert
        End If
        ' The time token is verified against the reply's portal certificate and the merged
        ' revocation list. It is accepted only when its nonce equals the one sent.
        Dim tm = _verifier.VerifyTime(New LicenseFile() With {.Time = f.Time, .PortalCert = f.PortalCert, .Revocations = n.Revocations})
        If tm IsNot Nothing AndAlso tm.Nonce = nonce Then n.Time = f.Time
        MergeAddress(n, f.Address)
        ' This check runs without a last-seen time, unlike Evaluate.
        Dim st = _verifier.Check(n, _device.Value.Hashes, Clock.Invoke(), Nothing)
        ' Only Invalid, WrongDevice and None reject the reply. Save has not run yet, so the stored
        ' file stays unchanged. States such as Expired are still saved.
        If st.State = LicenseState.Invalid OrElse st.State = LicenseState.WrongDevice OrElse st.State = LicenseState.None Then _
            Throw New InvalidOperationException("Die Antwort des Lizenzportals ist ungültig. Es wurde nichts geändert. " & st.Reason)
        d.File = n
        ' A trial passes Nothing here, so an ID that is already stored is kept.
        If id IsNot Nothing Then d.IdProtected = SecretProtector.Protect(id)
        Save(d)
        ' Re-reads the saved file and evaluates it with the stored last-seen time.
        Return Evaluate()
    End Function

    ''' <summary>Adress-Stueck uebernehmen, wenn es gueltig und neuer als das vorhandene ist.</summary>
    Private Function MergeAddress(target As LicenseFile, token As String) As Boolean
        Dim a = _verifier.VerifyAddress(token)
        ' A token that fails verification never replaces the current address.
        If a Is Nothing Then Return False
        Dim current = _verifier.VerifyAddress(target.Address)
        ' Sequence numbers must rise strictly. With a current Seq of 3, a token with Seq 3 is
        ' rejected and one with Seq 4 is taken.
        If current IsNot Nothing AndAlso a.Seq <= current.Seq Then Return False
        target.Address = token
        Return True
    End Function

    ''' <summary>Ein Adress-Stueck uebernehmen und speichern.</summary>
    Public Function ApplyAddress(token As String) As Boolean
        Dim d = Load()
        If Not MergeAddress(d.File, token) Then Return False
        Save(d)
        Return True
    End Function

    ''' <summary>Lizenzdatei einpflegen. Enthaelt sie ein neueres Adress-Stueck, wird es uebernommen.</summary>
    Public Function Import(path1 As String) As String
        Dim f As LicenseFile
        Try
            ' Files over 262144 bytes (256 KiB) are rejected before they are read. Other file
            ' errors pass through unchanged.
            If New IO.FileInfo(path1).Length > 262144 Then Throw New InvalidOperationException("Das ist keine WelvoVio-Lizenzdatei.")
            f = Text.Json.JsonSerializer.Deserialize(Of LicenseFile)(IO.File.ReadAllText(path1), LicJson.Options)
        Catch ex As Text.Json.JsonException
            Throw New InvalidOperationException("Das ist keine WelvoVio-Lizenzdatei.")
        End Try
        If f Is Nothing Then Throw New InvalidOperationException("Das ist keine WelvoVio-Lizenzdatei.")
        Dim parts As New List(Of String)()
        Dim d = Load()
        ' The address is merged first and independently of any entitlement, so its message comes
        ' first in the result.
        Dim addressChanged = MergeAddress(d.File, f.Address)
        If addressChanged Then parts.Add("Die neue Portal-Adresse wurde übernommen.")
        If Not String.IsNullOrEmpty(f.Entitlement) Then
            ' Neue Lizenz; fehlende Aktivierung, Portal-Zertifikat und Sperrliste bleiben aus der bisherigen Datei.
            Dim n As New LicenseFile() With {.Entitlement = f.Entitlement, .IssuerCert = f.IssuerCert,
                                 .Activation = If(f.Activation, d.File.Activation),
                                 .PortalCert = If(f.PortalCert, d.File.PortalCert),
                                 .Revocations = If(f.Revocations, d.File.Revocations),
                                 .Trial = d.File.Trial, .Address = d.File.Address, .Time = d.File.Time}
            ' Checked without a last-seen time, like the portal reply in Apply.
            Dim st = _verifier.Check(n, _device.Value.Hashes, Clock.Invoke(), Nothing)
            If st.State = LicenseState.WrongDevice Then Throw New InvalidOperationException("Diese Lizenz gehört zu einem anderen PC.")
            ' Any state that can search is accepted, plus Expired.
            If Not st.CanSearch AndAlso st.State <> LicenseState.Expired Then Throw New InvalidOperationException("Die Lizenzdatei ist ungültig. " & st.Reason)
            Dim prev = SignedToken.Peek(Of Entitlement)(d.File.Entitlement, "ent")
            Dim nxt = SignedToken.Peek(Of Entitlement)(f.Entitlement, "ent")
            ' Rejects a lower revision of the same license. Example: stored Rev 5 and file Rev 4
            ' throws, while Rev 5 or higher is accepted.
            If prev IsNot Nothing AndAlso prev.Lic = nxt.Lic AndAlso nxt.Rev < prev.Rev Then Throw New InvalidOperationException("Es ist bereits eine neuere Lizenz vorhanden.")
            ' Setting addressChanged here marks the new license as a change, so the check below
            ' passes and the file is saved.
            d.File = n : addressChanged = True
            parts.Add(Describe(st) & ".")
        End If
        ' Throws without saving, even though MergeAddress may already have been called on the
        ' in-memory copy.
        If Not addressChanged Then Throw New InvalidOperationException("Die Datei enthält nichts Neues oder ist ungültig.")
        Save(d)
        ' The message lines are joined with CRLF.
        Return String.Join(vbCrLf, parts)
    End Function

    ''' <summary>Eine Testphase-Lizenz beim Portal holen.</summary>
    Public Async Function StartTrialAsync() As Task(Of LicenseStatus)
        RequireUsableDevice()
        Dim nonce = NewNonce()
        Using client As New PortalClient(PortalUrl())
            ' The client is disposed only after Apply has stored or rejected the reply.
            Dim f = Await client.StartTrialAsync(_device.Value.Hashes, nonce, CancellationToken.None)
            Return Apply(f, nonce, Nothing)
        End Using
    End Function

    ''' <summary>Die Lizenz zu einer Lizenz-ID beim Portal abrufen und fuer dieses Geraet aktivieren.</summary>
    Public Async Function ActivateAsync(licenseIdText As String) As Task(Of LicenseStatus)
        Dim id = LicenseId.Normalize(licenseIdText)
        ' Normalize returns Nothing for a malformed ID; this is checked before the device checks.
        If id Is Nothing Then Throw New InvalidOperationException("Die Lizenz-ID enthält einen Tippfehler. Sie hat die Form XXXX-XXXX-XXXX-XXXX.")
        RequireUsableDevice()
        Dim nonce = NewNonce()
        Using client As New PortalClient(PortalUrl())
            Dim f = Await client.ActivateAsync(id, _device.Value.Hashes, nonce, CancellationToken.None)
            Return Apply(f, nonce, id)
        End Using
    End Function

End Class
