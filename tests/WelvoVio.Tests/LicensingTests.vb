Imports System.IO
Imports System.Text.Json
Imports System.Threading
Imports WelvoVio.Core
Imports WelvoVio.Licensing
Imports Xunit

''' <summary>Lizenz: Pruefer, LicenseGuard und Updater gegen ein im Test signierendes Loopback-Portal.</summary>
Public Class LicensingTests
    Implements IDisposable

    ''' <summary>
    ''' Three hardware hashes. OtherDevice below shares only the TPM hash with this device.
    ''' </summary>
    Private Shared ReadOnly Device As New DeviceInfo With {.Hashes = New DeviceHashes With {.Uuid = "uuid-1", .Board = "board-1", .Tpm = "tpm-1"}}
    ' Nur ein Merkmal gleich: zu wenig fuer Matches (mindestens zwei).
    Private Shared ReadOnly OtherDevice As New DeviceHashes With {.Uuid = "uuid-2", .Board = "board-2", .Tpm = "tpm-1"}
    ''' <summary>
    ''' One day after the portal's issue time T0. NewGuard fixes the clock to this value.
    ''' </summary>
    Private Shared ReadOnly Today As Date = TestPortal.T0.AddDays(1)

    ''' <summary>
    ''' Holds the license file of each guard created in a test and is deleted in Dispose.
    ''' </summary>
    Private ReadOnly _dir As String = Directory.CreateTempSubdirectory("wv-lic-").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>Zeitablage im Speicher statt der Registry.</summary>
    Private Class TimeStore
        Implements ITimeStore
        ''' <summary>
        ''' Keeps the last seen time and the server time in memory, starting empty. Write always
        ''' reports success.
        ''' </summary>
        Private _seen As Date?, _server As Long
        Public Function Read() As (LastSeen As Date?, ServerAt As Long) Implements ITimeStore.Read
            Return (_seen, _server)
        End Function
        Public Function Write(lastSeen As Date, serverAt As Long) As Boolean Implements ITimeStore.Write
            _seen = lastSeen : _server = serverAt
            Return True
        End Function
    End Class

    Private Function NewGuard(p As TestPortal) As LicenseGuard
        ' Every guard shares the test directory, an empty in-memory time store and the fixed
        ' clock.
        Return New LicenseGuard(_dir, p.Provider(), New TimeStore(), Device) With {.Clock = Function() Today}
    End Function

    Private Sub WriteJson(file As String, value As Object)
        ' Serializes with the runtime type and the license JSON options, so the file has the same
        ' shape the guard reads.
        IO.File.WriteAllText(file, JsonSerializer.Serialize(value, value.GetType(), LicJson.Options))
    End Sub

    <Theory>
    <InlineData("Lizenz", 10, LicenseState.Valid)>
    <InlineData("Lizenz", 340, LicenseState.ExpiringSoon)>
    <InlineData("Lizenz", 370, LicenseState.Grace)>
    <InlineData("Lizenz", 380, LicenseState.Expired)>
    <InlineData("Testphase", 1, LicenseState.Trial)>
    <InlineData("Testphase", 15, LicenseState.TrialExpired)>
    <InlineData("anderer PC", 10, LicenseState.WrongDevice)>
    <InlineData("Uhr zurueckgestellt", 10, LicenseState.ClockTampered)>
    <InlineData("gesperrter Portalschluessel", 10, LicenseState.Invalid)>
    <InlineData("fremd signierte Berechtigung", 10, LicenseState.Invalid)>
    Public Sub PrueferErgibtZustand(fall As String, tag As Integer, expected As LicenseState)
        ' The license runs 365 days from T0. Day 340 falls 25 days before expiry, day 370 is 5
        ' days past it, and day 380 is 15 days past it, beyond the grace that ends 14 days after
        ' expiry. The trial lasts 14 days, so day 15 is over.
        Using p As New TestPortal()
            Dim f = If(fall = "Testphase", p.Trial(Device.Hashes, TestPortal.T0),
                       p.License(Device.Hashes, TestPortal.T0, If(fall = "fremd signierte Berechtigung", p.PortalKey, Nothing)))
            ' The revocation list names the portal's own key, which is expected to make the
            ' otherwise correct license Invalid.
            If fall = "gesperrter Portalschluessel" Then f.Revocations = p.Revoked(p.PortalKey)
            Dim now = TestPortal.T0.AddDays(tag)
            ' The last seen time, two days after "now", makes the clock appear to have been turned
            ' back. In all other cases no last seen time is passed.
            Dim st = New LicenseVerifier(p.Provider().MasterKey()).Check(f, If(fall = "anderer PC", OtherDevice, Device.Hashes), now,
                                                                         If(fall = "Uhr zurueckgestellt", now.AddDays(2), CType(Nothing, Date?)))
            Assert.Equal(expected, st.State)
        End Using
    End Sub

    <Theory>
    <InlineData("0123-4567-89AB-CDEZ", "0123456789ABCDEZ")>
    <InlineData(" o123 4567 89ab cdez ", "0123456789ABCDEZ")>
    <InlineData("0L23-4567-89AB-CDEZ", "0123456789ABCDEZ")>
    <InlineData("0123-4567-89AB-CDE0", Nothing)>
    <InlineData("0123-4567-89AB-CDUZ", Nothing)>
    <InlineData("0123-4567-89AB-CDE", Nothing)>
    <InlineData(Nothing, Nothing)>
    Public Sub LizenzIdNormalisieren(input As String, expected As String)
        ' Spaces and hyphens are dropped and letters are upper-cased. "o" becomes 0 and "L"
        ' becomes 1. A wrong last character, a "U" or a missing character all yield Nothing.
        Assert.Equal(expected, LicenseId.Normalize(input))
    End Sub

    <Theory>
    <InlineData(LicenseState.None, 0, "WelvoVio ist noch nicht lizenziert")>
    <InlineData(LicenseState.Trial, 1, "Testphase bis 01.03.2026 (noch 1 Tag)")>
    <InlineData(LicenseState.TrialExpired, 0, "Die Testphase ist abgelaufen")>
    <InlineData(LicenseState.Valid, 200, "Lizenz gültig bis 01.03.2026")>
    <InlineData(LicenseState.ExpiringSoon, 5, "Lizenz läuft am 01.03.2026 ab (noch 5 Tage)")>
    <InlineData(LicenseState.Grace, 0, "Lizenz am 01.03.2026 abgelaufen. Die Indexierung ist angehalten, die Suche ist noch bis 15.03.2026 möglich")>
    <InlineData(LicenseState.Expired, 0, "Lizenz am 01.03.2026 abgelaufen")>
    <InlineData(LicenseState.WrongDevice, 0, "Die Lizenz gehört zu einem anderen PC")>
    <InlineData(LicenseState.ClockTampered, 0, "Die Uhr dieses PCs wurde zurückgestellt. Bitte die Uhrzeit korrigieren und danach die Lizenz online abrufen")>
    <InlineData(LicenseState.Invalid, 0, "Die Lizenz ist ungültig")>
    Public Sub ZustandBeschreiben(state As LicenseState, days As Integer, expected As String)
        ' The date is built as local noon and converted to UTC, so the text shows 01.03.2026 in
        ' any time zone. The cases also check the singular "Tag" against the plural "Tage".
        Dim s As New LicenseStatus With {.State = state, .DaysLeft = days, .Until = New Date(2026, 3, 1, 12, 0, 0, DateTimeKind.Local).ToUniversalTime()}
        Assert.Equal(expected, LicenseGuard.Describe(s))
    End Sub

    <Fact>
    Public Sub EingebauterAnbieterOhneHauptschluesselIstUngueltig()
        Using p As New TestPortal()
            WriteJson(Path.Combine(_dir, LicenseGuard.FileName), New LicenseData With {.File = p.License(Device.Hashes, TestPortal.T0)})
            ' Without a provider, the guard has no master key, and even a correctly signed license
            ' file counts as Invalid.
            Dim st = New LicenseGuard(_dir, Nothing, New TimeStore(), Device).Evaluate()
            Assert.Equal(LicenseState.Invalid, st.State)
            Assert.Equal("Kein Hauptschluessel eingebaut", st.Reason)
            ' Dieselbe Datei gilt nur fuer den Pruefer mit dem Testschluessel.
            Assert.Equal(LicenseState.Valid, NewGuard(p).Evaluate().State)
        End Using
    End Sub

    <Fact>
    Public Sub LizenzdateiEinpflegen()
        Using p As New TestPortal()
            Dim guard = NewGuard(p)
            Dim file = Path.Combine(_dir, "import.json")
            ' Runs the import, expects an InvalidOperationException and returns its message.
            Dim fails = Function() Assert.Throws(Of InvalidOperationException)(Function() guard.Import(file)).Message
            IO.File.WriteAllText(file, "keine Lizenz")
            Assert.Equal("Das ist keine WelvoVio-Lizenzdatei.", fails())
            IO.File.WriteAllText(file, "{}")
            Assert.Equal("Die Datei enthält nichts Neues oder ist ungültig.", fails())
            WriteJson(file, p.License(OtherDevice, TestPortal.T0))
            Assert.Equal("Diese Lizenz gehört zu einem anderen PC.", fails())
            ' None of the three rejected files may create the guard's license file.
            Assert.False(IO.File.Exists(guard.FilePath))

            WriteJson(file, p.License(Device.Hashes, TestPortal.T0))
            ' A successful import returns a message with the expiry date in local time.
            Assert.Equal($"Lizenz gültig bis {TestPortal.T0.AddDays(365).ToLocalTime():dd.MM.yyyy}.", guard.Import(file))
            Assert.Equal(LicenseState.Valid, guard.Evaluate().State)
        End Using
    End Sub

    <Fact>
    Public Sub DatenschutzhinweisBehaeltErstenZeitpunkt()
        Using p As New TestPortal()
            Dim guard = NewGuard(p)
            Assert.Null(guard.Load().PrivacyAt)
            guard.AcceptPrivacy()
            ' Moves the clock 30 days ahead. Accepting again must keep the first timestamp.
            guard.Clock = Function() Today.AddDays(30)
            guard.AcceptPrivacy()
            Assert.Equal(LicJson.ToUnix(Today), guard.Load().PrivacyAt.Value)
        End Using
    End Sub

    <Fact>
    Public Async Function AbrufOhneLizenzIdHoltTestphase() As Task
        Using p As New TestPortal()
            Dim guard = NewGuard(p)
            ' Refreshing is refused until the privacy notice has been accepted.
            Dim ex = Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() guard.RefreshAsync())
            Assert.Equal("Bitte zuerst den Datenschutzhinweis zur Kenntnis nehmen.", ex.Message)
            guard.AcceptPrivacy()
            Dim st = Await guard.RefreshAsync()
            Assert.Equal(LicenseState.Trial, st.State)
            ' The trial ends 14 days after T0, and the clock stands at T0 + 1, so 13 days remain.
            Assert.Equal(13, st.DaysLeft)
            ' Die Serverzeit traegt die eigene Nonce und wird mit abgelegt.
            Assert.Equal(LicJson.ToUnix(TestPortal.T0), guard.Verifier.VerifyTime(guard.Load().File).At)
        End Using
    End Function

    ''' <summary>
    ''' Erfolgreiche Aktivierung ueber PortalClient und den Pruefer des Guards: LicenseGuard.ActivateAsync
    ''' legt die ID zuletzt per DPAPI ab, das es nur unter Windows gibt. Abgelehnte Anfrage und Tippfehler
    ''' laufen durch LicenseGuard.ActivateAsync selbst (sie enden vor DPAPI).
    ''' </summary>
    <Fact>
    Public Async Function AktivierungUndAbgelehnteLizenzId() As Task
        Using p As New TestPortal()
            Dim guard = NewGuard(p)
            ' Talks to the loopback portal directly, so the guard's own activation step that needs
            ' Windows is skipped.
            Using client As New PortalClient(guard.PortalUrl())
                Dim f = Await client.ActivateAsync(LicenseId.Normalize(TestPortal.LicenseText), Device.Hashes, "nonce")
                Dim st = guard.Verifier.Check(f, Device.Hashes, Today)
                Assert.Equal(LicenseState.Valid, st.State)
                ' The activated license is valid until exactly 365 days after T0.
                Assert.Equal(TestPortal.T0.AddDays(365), st.Until.Value)
            End Using

            guard.AcceptPrivacy()
            ' The portal rejects an ID it does not know. Its message reaches the caller as a
            ' PortalException.
            Dim refused = Await Assert.ThrowsAsync(Of PortalException)(Function() guard.ActivateAsync("1000-0000-0000-000Y"))
            Assert.Equal("Diese Lizenz-ID ist nicht bekannt. Bitte die Eingabe prüfen.", refused.Message)
            ' A malformed ID is rejected locally as a typo, before any request is sent.
            Dim typo = Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() guard.ActivateAsync("0123-4567-89AB-CDE0"))
            Assert.Equal("Die Lizenz-ID enthält einen Tippfehler. Sie hat die Form XXXX-XXXX-XXXX-XXXX.", typo.Message)
            ' After both failures no license has been stored.
            Assert.Equal(LicenseState.None, guard.Evaluate().State)
        End Using
    End Function

    <Fact>
    Public Async Function UpdatePruefenUndHerunterladen() As Task
        Using p As New TestPortal()
            Dim guard = NewGuard(p)
            ' The portal now serves a signed manifest for version 2.0.0 and a signed address
            ' change with sequence number 1.
            p.Update = p.Sign(DocType.Update, p.Manifest("2.0.0"))
            p.Address = p.Sign(DocType.Address, New AddressChange With {.Seq = 1, .Url = p.Url & "/neu"})
            Assert.Null(Await New Updater(guard, New Version(2, 0, 0, 7)).CheckAsync())
            Dim updater As New Updater(guard, New Version(1, 9, 9))
            Dim m = Await updater.CheckAsync()
            Assert.Equal("2.0.0", m.Version)
            ' Die signierte Adresse aus der Antwort gilt fuer alle weiteren Abrufe.
            Assert.Equal(p.Url & "/neu", guard.PortalUrl())

            Dim folder = Path.Combine(_dir, "updates")
            ' The download is saved under the setup file name and returned as a stream with the
            ' full setup length.
            Using s = Await updater.DownloadAsync(m, folder, Nothing, CancellationToken.None)
                Assert.Equal(p.Setup.Length, s.Length)
            End Using
            Assert.Equal(p.Setup, File.ReadAllBytes(Path.Combine(folder, TestPortal.SetupFile)))

            ' The manifest is built with 64 zeros as its second value. The download must then be
            ' rejected as damaged, and the file must be removed so the folder is left empty.
            Dim damaged = Await Assert.ThrowsAsync(Of PortalException)(
                Function() updater.DownloadAsync(p.Manifest("2.0.0", New String("0"c, 64)), folder, Nothing, CancellationToken.None))
            Assert.Equal("Die Update-Datei ist beschädigt und wurde verworfen.", damaged.Message)
            Assert.Empty(Directory.GetFiles(folder))

            ' Ein nicht mit dem Hauptschluessel signiertes Manifest zaehlt nicht.
            p.Update = SignedToken.Sign(DocType.Update, p.Manifest("3.0.0"), p.Issuer)
            ' The manifest is signed with the issuer's key instead of the master key, so no update
            ' is offered.
            Assert.Null(Await updater.CheckAsync())
        End Using
    End Function
End Class
