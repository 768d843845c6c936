''' <summary>
''' Turns a license file into a LicenseStatus by walking a trust chain rooted in the master public
''' key. The master key signs the revocation list and the issuer and portal key certificates. The
''' issuer key signs the entitlement, and the portal key signs activations, trials and server time.
''' Each token must name its signer's key ID and carry a timestamp inside that key's validity
''' window. The revocation list has to be verified before any certificate, because certificates are
''' checked against it. Address-change and update tokens are checked directly against the master
''' key.
''' </summary>
Public Class LicenseStatus
    Public Property State As LicenseState
    Public Property Until As Date?
    Public Property DaysLeft As Integer
    Public Property Lic As String
    Public Property NameEnc As String
    Public Property Reason As String

    Public ReadOnly Property CanIndex As Boolean
        Get
            ' Only these states allow full use; see CanSearch for the grace case.
            Return State = LicenseState.Trial OrElse State = LicenseState.Valid OrElse State = LicenseState.ExpiringSoon
        End Get
    End Property

    Public ReadOnly Property CanSearch As Boolean
        Get
            ' During grace, searching still works but indexing stops.
            Return CanIndex OrElse State = LicenseState.Grace
        End Get
    End Property
End Class

Public Class LicenseVerifier
    Public Const TrialDays As Integer = 14
    Public Const WarnDays As Integer = 30
    Public Const GraceDays As Integer = 14
    Public Shared ReadOnly ClockTolerance As TimeSpan = TimeSpan.FromHours(24)

    ''' <summary>
    ''' Verifies key certificates, revocation lists, address changes and update manifests.
    ''' </summary>
    Private ReadOnly _master As Byte()

    Public Sub New(masterPublicKey As Byte())
        _master = masterPublicKey
    End Sub

    ''' <summary>
    ''' The clock check runs before any token is read. If now is more than 24 hours behind lastSeen,
    ''' the result is ClockTampered. A smaller rollback is clamped to lastSeen, so setting the clock
    ''' back by hours cannot stretch a term.
    ''' </summary>
    Public Function Check(file As LicenseFile, device As DeviceHashes, now As Date, Optional lastSeen As Date? = Nothing) As LicenseStatus
        If file Is Nothing Then Return New LicenseStatus With {.State = LicenseState.None}

        If lastSeen.HasValue Then
            If now < lastSeen.Value - ClockTolerance Then Return New LicenseStatus With {.State = LicenseState.ClockTampered}
            If now < lastSeen.Value Then now = lastSeen.Value
        End If

        Try
            ' A full license (entitlement plus activation) takes precedence, and the trial token
            ' is consulted only when either part is missing.
            If Not String.IsNullOrEmpty(file.Entitlement) AndAlso Not String.IsNullOrEmpty(file.Activation) Then
                Return CheckLicense(file, device, now)
            End If
            If Not String.IsNullOrEmpty(file.Trial) Then
                Return CheckTrial(file, device, now)
            End If
        Catch ex As ArgumentOutOfRangeException
            Return Bad("Ungueltige Angaben: " & ex.Message)
        Catch ex As FormatException
            Return Bad("Ungueltige Angaben: " & ex.Message)
        End Try
        Return New LicenseStatus With {.State = LicenseState.None}
    End Function

    Private Function CheckLicense(file As LicenseFile, device As DeviceHashes, now As Date) As LicenseStatus
        Dim revoked = RevokedKids(file)
        If revoked Is Nothing Then Return Bad("Sperrliste ungueltig")

        Dim issuer = VerifyCert(file.IssuerCert, "issuer", revoked)
        If issuer Is Nothing Then Return Bad("Ausstellerschluessel ungueltig oder gesperrt")
        Dim portalKey = VerifyCert(file.PortalCert, "portal", revoked)
        If portalKey Is Nothing Then Return Bad("Portalschluessel ungueltig oder gesperrt")

        ' The entitlement must be signed by the issuer key and name that key's ID, and its
        ' IssuedAt must fall within the certificate's FromAt..ToAt window.
        Dim ent = SignedToken.Verify(Of Entitlement)(file.Entitlement, "ent", B64.Dec(issuer.Pub))
        If ent Is Nothing OrElse ent.Kid <> issuer.Kid OrElse Not InRange(ent.IssuedAt, issuer) Then
            Return Bad("Berechtigung ungueltig")
        End If

        Dim act = SignedToken.Verify(Of Activation)(file.Activation, "act", B64.Dec(portalKey.Pub))
        If act Is Nothing OrElse act.Device Is Nothing OrElse act.Kid <> portalKey.Kid OrElse Not InRange(act.ActivatedAt, portalKey) Then
            Return Bad("Aktivierung ungueltig")
        End If

        If String.IsNullOrEmpty(ent.Lic) OrElse ent.Lic <> act.Lic Then
            Return Bad("Aktivierung gehoert zu einer anderen Lizenz")
        End If

        Dim until As Date
        ' A fixed UntilAt wins. Otherwise the term runs Days from activation, which must lie
        ' between one day (86400 s) before issuance and RedeemByAt. Example: activation at t with
        ' Days 365 gives t + 365 days.
        If ent.UntilAt.HasValue Then
            until = LicJson.FromUnix(ent.UntilAt.Value)
        Else
            If ent.Days <= 0 OrElse act.ActivatedAt > ent.RedeemByAt OrElse act.ActivatedAt < ent.IssuedAt - 86400 Then
                Return Bad("Aktivierung ausserhalb der Einloesefrist")
            End If
            until = LicJson.FromUnix(act.ActivatedAt).AddDays(ent.Days)
        End If

        Dim status = New LicenseStatus With {.Until = until, .Lic = ent.Lic, .NameEnc = ent.NameEnc, .DaysLeft = DaysUntil(until, now)}
        ' The device check comes first, so a foreign device gets WrongDevice even when the license
        ' has expired. Example: 20 days left gives ExpiringSoon, 40 gives Valid, 5 days past gives
        ' Grace and 20 days past gives Expired.
        If device Is Nothing OrElse Not act.Device.Matches(device) Then
            status.State = LicenseState.WrongDevice
        ElseIf now < until Then
            status.State = If(until - now <= TimeSpan.FromDays(WarnDays), LicenseState.ExpiringSoon, LicenseState.Valid)
        ElseIf now < until.AddDays(GraceDays) Then
            status.State = LicenseState.Grace
        Else
            status.State = LicenseState.Expired
        End If
        Return status
    End Function

    ''' <summary>
    ''' Trials need only the portal key. A trial runs 14 days from StartAt; example: start t, now t
    ''' + 10 days gives Trial with DaysLeft 4.
    ''' </summary>
    Private Function CheckTrial(file As LicenseFile, device As DeviceHashes, now As Date) As LicenseStatus
        Dim revoked = RevokedKids(file)
        If revoked Is Nothing Then Return Bad("Sperrliste ungueltig")

        Dim portalKey = VerifyCert(file.PortalCert, "portal", revoked)
        If portalKey Is Nothing Then Return Bad("Portalschluessel ungueltig oder gesperrt")

        Dim trl = SignedToken.Verify(Of TrialGrant)(file.Trial, "trl", B64.Dec(portalKey.Pub))
        If trl Is Nothing OrElse trl.Device Is Nothing OrElse trl.Kid <> portalKey.Kid OrElse Not InRange(trl.StartAt, portalKey) Then
            Return Bad("Testphase ungueltig")
        End If

        Dim start = LicJson.FromUnix(trl.StartAt)
        Dim untilDate = start.AddDays(TrialDays)
        Dim status = New LicenseStatus With {.Until = untilDate, .DaysLeft = DaysUntil(untilDate, now)}
        If device Is Nothing OrElse Not trl.Device.Matches(device) Then
            status.State = LicenseState.WrongDevice
        ElseIf now < start - ClockTolerance Then
            status.State = LicenseState.ClockTampered
        Else
            status.State = If(now < untilDate, LicenseState.Trial, LicenseState.TrialExpired)
        End If
        Return status
    End Function

    Public Function VerifyAddress(token As String) As AddressChange
        Dim change = SignedToken.Verify(Of AddressChange)(token, "adr", _master)
        ' The signature alone is not enough: the URL must also pass the portal client's allow
        ' check.
        If change Is Nothing OrElse Not PortalClientBase.IsAllowedUrl(change.Url) Then Return Nothing
        Return change
    End Function

    Public Function VerifyUpdate(token As String) As UpdateManifest
        Dim update = SignedToken.Verify(Of UpdateManifest)(token, "upd", _master)
        ' Bounds the size to 1..2,000,000,000 bytes and requires the digest to be 64 characters,
        ' the hex length of SHA-256.
        If update Is Nothing OrElse UpdateManifest.ParseVersion(update.Version) Is Nothing OrElse
           Not UpdateManifest.IsValidFile(update.File) OrElse update.Size <= 0 OrElse
           update.Size > 2000000000L OrElse update.Sha256 Is Nothing OrElse update.Sha256.Length <> 64 Then
            Return Nothing
        End If
        Return update
    End Function

    ''' <summary>
    ''' Uses the same revocation and portal-key chain as the license checks, but reports every
    ''' failure as Nothing instead of a status.
    ''' </summary>
    Public Function VerifyTime(file As LicenseFile) As ServerTime
        If file Is Nothing OrElse String.IsNullOrEmpty(file.Time) Then Return Nothing
        Dim revoked = RevokedKids(file)
        If revoked Is Nothing Then Return Nothing
        Dim portalKey = VerifyCert(file.PortalCert, "portal", revoked)
        If portalKey Is Nothing Then Return Nothing
        Dim time = SignedToken.Verify(Of ServerTime)(file.Time, "tim", B64.Dec(portalKey.Pub))
        Return If(time IsNot Nothing AndAlso time.Kid = portalKey.Kid AndAlso InRange(time.At, portalKey), time, Nothing)
    End Function

    Public Function VerifyCert(token As String, role As String, revoked As System.Collections.Generic.ICollection(Of String)) As KeyCert
        Dim cert = SignedToken.Verify(Of KeyCert)(token, "key", _master)
        ' The role check stops an issuer certificate from standing in for a portal certificate,
        ' and the reverse.
        If cert Is Nothing OrElse cert.Role <> role OrElse String.IsNullOrEmpty(cert.Pub) Then Return Nothing
        Try
            ' Requiring the ID to equal the one computed from the public key binds ID and key
            ' together, so revocation by ID covers that key. Undecodable key data gives Nothing.
            If KeyCert.ComputeKid(B64.Dec(cert.Pub)) <> cert.Kid Then Return Nothing
        Catch ex As FormatException
            Return Nothing
        End Try
        ' Passing Nothing for revoked skips the revocation check.
        If revoked IsNot Nothing AndAlso revoked.Contains(cert.Kid) Then Return Nothing
        Return cert
    End Function

    Private Function RevokedKids(file As LicenseFile) As HashSet(Of String)
        ' No list means nothing is revoked. A list that fails verification gives Nothing, which
        ' callers treat as invalid rather than as empty.
        If String.IsNullOrEmpty(file.Revocations) Then Return New HashSet(Of String)()
        Dim rev = SignedToken.Verify(Of Revocations)(file.Revocations, "rev", _master)
        If rev Is Nothing Then Return Nothing
        Return New HashSet(Of String)(If(rev.Kids, New List(Of String)()))
    End Function

    Private Shared Function InRange(at As Long, c As KeyCert) As Boolean
        ' Both ends are inclusive: at = ToAt still passes.
        Return at >= c.FromAt AndAlso Not at > c.ToAt
    End Function

    Private Shared Function DaysUntil(untilDate As Date, now As Date) As Integer
        ' Rounds partial days up and never goes negative: 2.1 days gives 3, and -1.5 days gives
        ' Ceiling -1, clamped to 0.
        Return Math.Max(0, CInt(Math.Ceiling((untilDate - now).TotalDays)))
    End Function

    Private Shared Function Bad(reason As String) As LicenseStatus
        Return New LicenseStatus With {.State = LicenseState.Invalid, .Reason = reason}
    End Function
End Class
