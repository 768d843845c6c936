Option Strict On
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

''' <summary>Signierfähige Dokumente; der reservierte Text schützt vor Fremdsignaturen.</summary>
Public NotInheritable Class DocType
    Public Const KeyCert = "key"
    Public Const Revocations = "rev"
    Public Const Entitlement = "ent"
    Public Const Activation = "act"
    Public Const Trial = "trl"
    Public Const Address = "adr"
    Public Const Update = "upd"
    Public Const Time = "tim"
    Private Sub New()
    End Sub
End Class

''' <summary>Umzugsadresse (Logik liegt erst in der Integration). Seq ist monoton:
''' ein Replay des vorigen Eintrags scheitert an der Anti-Replay-Prüfung.</summary>
Public Class AddressChange
    Public Property Seq As Integer
    Public Property Url As String
    Public Property IssuedAt As Long
End Class

''' <summary>Manifest eines veröffentlichten Updates (Logik erst in der Integration).</summary>
Public Class UpdateManifest
    Public Property Version As String
    Public Property File As String
    Public Property Sha256 As String
    Public Property Size As Long
    Public Property Notes As String
    Public Property IssuedAt As Long

    ''' <summary>Nur Dateinamen in festem Namensmuster: ein Abrufpfad darf nie aus
    ''' freien Serverdaten gebaut werden.</summary>
    Public Shared Function IsValidFile(name As String) As Boolean
        ' \A and \z anchor the whole name with no trailing newline, and only lowercase hex is
        ' allowed. Example: "WelvoVio-Setup-2.10.3-0123456789abcdef.exe".
        Return name IsNot Nothing AndAlso Regex.IsMatch(name,
            "\AWelvoVio-Setup-[0-9]{1,5}\.[0-9]{1,5}\.[0-9]{1,5}-[0-9a-f]{16}\.exe\z")
    End Function

    ''' <summary>Streng m.m.p — Versionen werden nie als Text verglichen.</summary>
    Public Shared Function ParseVersion(text As String) As System.Version
        ' This rejects "2.1", "v2.1.0" and surrounding spaces. Parts of at most 5 digits keep
        ' each value within Int32, so Parse cannot overflow.
        If text Is Nothing OrElse Not Regex.IsMatch(text, "\A[0-9]{1,5}\.[0-9]{1,5}\.[0-9]{1,5}\z") _
       Then Return Nothing
        ' System.Version compares numerically, so 2.10.0 ranks above 2.9.0.
        Return System.Version.Parse(text)
    End Function
End Class

''' <summary>Zeit-Dokument: Warrant des Portals (erst bei Updates, Adress-Wechsel und
''' Deaktivierung erneuert). Nonce ist <c>B64.Enc(Guid.ToByteArray())</c>, Kid die des
''' <c>portal</c>-Keys.</summary>
Public Class ServerTime
    Public Property At As Long
    Public Property Nonce As String
    Public Property Kid As String
End Class

''' <summary>Schlüsselkreis-Rollen; <see cref="Verifier.AcceptKeyCert"/> prüft sie.</summary>
Public NotInheritable Class KeyRole
    Public Const Issuer = "issuer"
    Public Const Portal = "portal"
    Private Sub New()
    End Sub
End Class

''' <summary>Offline-Rolloverblatt: signiert ein älterer Schlüssel einen noch ungesehenen
''' neuen, gilt er danach, bis es abläuft oder in der Killliste steht.</summary>
Public Class KeyCert
    Public Property Kid As String
    Public Property Role As String
    Public Property Pub As String
    Public Property Name As String
    Public Property FromAt As Long
    Public Property ToAt As Long
    ''' <summary>kid = ersten 64 Bit des SHA-256 über den Public Key.</summary>
    Public Shared Function ComputeKid(publicKey As Byte()) As String
        ' SHA-256 gives 64 hex characters, and the first 16 are the 64 bits. ToHexString
        ' produces upper case, hence the lowering.
        Return Convert.ToHexString(SHA256.HashData(publicKey)).Substring(0, 16).ToLowerInvariant()
    End Function
End Class

''' <summary>Killliste; das Portal signiert sie als aktuelle Liste (monotones <c>seq</c>,
''' nie leer — mindestens ein Platzhalter-kid).</summary>
Public Class Revocations
    Public Property Seq As Integer
    Public Property Kids As New List(Of String)
    Public Property IssuedAt As Long
End Class

''' <summary>Anspruch, ausgegeben vom Lizenz-Schlüssel. Lic enthält die Plan-Domain (z.B.
''' .FPS), Rev die Anspruchsrevision (Widerruf). NameEnc wird nur verschlüsselt
''' transportiert und hier nie entschlüsselt.</summary>
Public Class Entitlement
    Public Property Lic As String
    Public Property Rev As Integer
    Public Property Days As Integer
    Public Property RedeemByAt As Long
    Public Property UntilAt As Long?
    Public Property Seats As Integer = 1
    Public Property NameEnc As String
    Public Property IssuedAt As Long
    Public Property Kid As String
End Class

''' <summary>Hashes samt Toleranz-Regel (≥ 2 passende Paare); einzeln optional, der
''' TPM-Hash über das Endorsement-Merkmal nie der rohe Modulus.</summary>
Public Class DeviceHashes
    Public Const RequiredMatches = 2
    Public Property Uuid As String
    Public Property Board As String
    Public Property Tpm As String
    ''' <summary>
    ''' Returns 0 to 3. With fewer than two readable hashes, Matches can never succeed.
    ''' </summary>
    Public Function Count() As Integer
        Return {Uuid, Board, Tpm}.Where(Function(h) Not String.IsNullOrEmpty(h)).Count()
    End Function
    Public Function Matches(other As DeviceHashes) As Boolean
        If other Is Nothing Then Return False
        ' An empty hash on this side never counts, so two devices both missing the same
        ' feature do not match on it.
        Return Same(Uuid, other.Uuid) + Same(Board, other.Board) + Same(Tpm, other.Tpm) >= 2
    End Function
    Private Shared Function Same(a As String, b As String) As Integer
        ' Ordinal comparison means the encoded hashes must be identical character for
        ' character.
        Return If(Not String.IsNullOrEmpty(a) AndAlso String.Equals(a, b, StringComparison.Ordinal), 1, 0)
    End Function
End Class

''' <summary>Auswertung der Registrierungsakte; unter Lic legt die Integration die
''' Org-Domain-Referenz ab, Device sind die bestätigten Version-2-Hashes.</summary>
Public Class Activation
    Public Property Lic As String
    ''' <summary>
    ''' Device starts as an empty instance, so it is not Nothing unless it is replaced.
    ''' </summary>
    Public Property Device As New DeviceHashes
    Public Property ActivatedAt As Long
    Public Property Kid As String
End Class

''' <summary>Warrant des Portals: Gerät hat Trial begonnen. <c>Kid</c> trägt die Domain
''' (.FPT/.FPS), unter der es gestartet wurde — bleibt bei Plan-Wechseln erhalten.</summary>
Public Class TrialGrant
    Public Property Device As New DeviceHashes
    Public Property StartAt As Long
    Public Property Kid As String
End Class
