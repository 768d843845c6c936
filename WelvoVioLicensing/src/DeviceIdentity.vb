Option Strict On
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Liest Geräte-Merkmale ohne zusätzliche System-Pakete (keine WMI/CIM-Abhängigkeit,
''' kein Logging): SMBIOS über <c>GetSystemFirmwareTable</c>, das TPM-Endorsement über
''' den Plattform-Kryptoanbieter (aus gutem Grund im Einsatz gegen Klonen — ein per
''' Image/VM geklontes System teilt SMBIOS und Platten-Seriennummer, aber nicht den EK,
''' ein Firmware-Hack ist aufwendiger). Jedes Feld ist einzeln best-effort.
''' </summary>
Partial Public NotInheritable Class DeviceIdentity

    Private Const RSMB = &H52534D42UI

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function GetSystemFirmwareTable(
    provider As UInteger, tableId As UInteger, buffer As Byte(), size As UInteger) As UInteger
    End Function

    <DllImport("ncrypt.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function NCryptOpenStorageProvider(
    ByRef provider As IntPtr, name As String, flags As Integer) As Integer
    End Function

    <DllImport("ncrypt.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function NCryptGetProperty(
    handle As IntPtr, prop As String, output As Byte(), size As Integer,
    ByRef result As Integer, flags As Integer) As Integer
    End Function

    <DllImport("ncrypt.dll")>
    Private Shared Function NCryptFreeObject(handle As IntPtr) As Integer
    End Function

    ' TPM_DEVICE_INFO aus tbs.h (sequenzielles, blittbares Struct).
    <StructLayout(LayoutKind.Sequential)>
    Private Structure TPM_DEVICE_INFO
        Public structVersion As Integer
        Public tpmVersion As Integer
        Public tpmInterfaceType As Integer
        Public tpmImpRevision As Integer
    End Structure

    <DllImport("tbs.dll")>
    Private Shared Function Tbsi_GetDeviceInfo(
        size As Integer, ByRef info As TPM_DEVICE_INFO) As Integer
    End Function

    Private Const EndorsementKey = "SYSTEM\CurrentControlSet\Services\TPM\WMI\Endorsement"

    Private Sub New()
    End Sub

    ''' <summary>Liest alle Merkmale (best-effort); Fehler landen in den <c>*Note</c>-Feldern.</summary>
    Public Shared Function Read() As DeviceInfo
        Dim info As New DeviceInfo
        Try
            ' Only Win32Exception and IOException are caught here, so any other exception
            ' leaves Read.
            ParseSmbios(ReadSmbios(), info)
        Catch ex As Win32Exception
            info.UuidNote = "SMBIOS nicht lesbar: " & ex.Message
            ' Both the UUID and the board come from the same table read, so one failure marks
            ' both.
            info.BoardNote = info.UuidNote
        Catch ex As IOException
            info.UuidNote = "SMBIOS nicht lesbar: " & ex.Message
            info.BoardNote = info.UuidNote
        End Try
        ' The TPM is read even when SMBIOS failed, because each feature counts on its own.
        ReadTpm(info)
        Return info
    End Function

    ''' <summary>Gehashtes Merkmal mit Namespace/Trennzeichen (gegen Übertraginterpretation).</summary>
    Public Shared Function HashOf(kind As String, value As Byte()) As String
        ' The namespace and kind prefix make identical bytes hash differently per kind.
        ' Changing this text changes every hash, so stored hashes would no longer match.
        Dim prefix = Encoding.ASCII.GetBytes("WelvoVio.Device.v1|" & kind & "|")
        Return B64.Enc(SHA256.HashData(prefix.Concat(value).ToArray()))
    End Function

    ''' <summary>
    ''' The first call passes no buffer and returns the size the table needs. A zero result
    ''' becomes a Win32Exception with the last error, which SetLastError on the declaration
    ''' makes readable.
    ''' </summary>
    Private Shared Function ReadSmbios() As Byte()
        Dim size = GetSystemFirmwareTable(RSMB, 0, Nothing, 0)
        If size = 0 Then Throw New Win32Exception(Marshal.GetLastWin32Error())
        Dim raw(CInt(size) - 1) As Byte
        ' If the table changes size between the two calls, an IOException is thrown. Read
        ' catches it like the Win32Exception.
        If GetSystemFirmwareTable(RSMB, 0, raw, size) <> size Then Throw New IOException("Groesse geaendert")
        Return raw
    End Function

    ''' <summary>SMBIOS-Struktur-Tabelle: UUID (Typ 1), Hauptplatine (Typ 2), VM-Erkennung.</summary>
    Public Shared Sub ParseSmbios(raw As Byte(), info As DeviceInfo)
        ' These defaults stay when the table has no type 1 or type 2 structure.
        info.UuidNote = "nicht vorhanden"
        info.BoardNote = "nicht vorhanden"
        Dim allStrings As New List(Of String)
        Dim takenBoard As Boolean = False
        ' Strukturen beginnen nach dem 8-Byte-Raw-Header.
        Dim p As Integer = 8
        While p + 4 <= raw.Length
            Dim t = raw(p)
            Dim l = CInt(raw(p + 1))
            ' A length under 4 or past the buffer stops parsing instead of reading out of
            ' range. Type 127 ends the table.
            If l < 4 OrElse p + l > raw.Length OrElse t = 127 Then Exit While
            ' Formatierter Bereich + String-Set bis zum doppelten Null-Byte.
            Dim strings As New List(Of String)
            ' The string set starts right after the formatted area of length l.
            Dim q = p + l
            While q < raw.Length AndAlso raw(q) <> 0
                Dim e = q
                While e < raw.Length AndAlso raw(e) <> 0
                    e += 1
                End While
                ' Latin1 maps every byte to one character, so decoding cannot fail on odd
                ' bytes.
                strings.Add(Encoding.Latin1.GetString(raw, q, e - q).Trim())
                q = e + 1
            End While
            ' A structure without strings ends in two zero bytes. Otherwise q already sits on
            ' the final zero and needs one step.
            q += If(strings.Count = 0, 2, 1)
            If t = 0 Then
                ' BIOS-Hersteller und -Version: nur für die VM-Erkennung.
                allStrings.Add(TextAt(raw, p, l, strings, 4))
                allStrings.Add(TextAt(raw, p, l, strings, 5))
            ElseIf t = 1 Then
                info.Manufacturer = TextAt(raw, p, l, strings, 4)
                info.Product = TextAt(raw, p, l, strings, 5)
                allStrings.Add(info.Manufacturer)
                allStrings.Add(info.Product)
                ' The UUID occupies bytes 8 to 23, so the formatted area must be at least 0x18
                ' = 24 bytes long.
                If l >= &H18 Then  ' ab Version 2.1 vorhanden
                    Dim u = raw.Skip(p + 8).Take(16).ToArray()
                    ' This rejects any UUID built from at most two distinct byte values, not
                    ' only all-0x00 or all-0xFF.
                    If u.Distinct().Count() <= 2 Then       ' alle 0x00 / 0xFF
                        info.UuidNote = "unbrauchbarer Platzhalter"
                    Else
                        info.Hashes.Uuid = HashOf("uuid", u)
                        info.UuidNote = "lesbar"
                    End If
                End If
            ElseIf t = 2 AndAlso Not takenBoard Then
                takenBoard = True
                Dim serial = TextAt(raw, p, l, strings, 7)
                If IsPlaceholder(serial) Then
                    info.BoardNote = "unbrauchbarer Platzhalter"
                Else
                    ' Seriennr. allein ist zu grob (Billigboards: feste Nummer);
                    ' Hersteller + Seriennummer gemeinsam.
                    Dim manufacturer = TextAt(raw, p, l, strings, 4)
                    ' Upper-casing before hashing makes case differences in the strings
                    ' irrelevant.
                    info.Hashes.Board = HashOf("board",
                        Encoding.UTF8.GetBytes((manufacturer & "|" & serial).ToUpperInvariant()))
                    info.BoardNote = "lesbar"
                End If
            End If
            ' If q runs past the buffer, the outer loop ends on its length check.
            p = q
        End While
        ' VM detection looks at the BIOS vendor and version and the system manufacturer and
        ' product. Board strings are not checked.
        info.IsVirtual = allStrings.Any(AddressOf IsVirtualText)
    End Sub

    ''' <summary>SMBIOS-String, auf den das Feld bei <paramref name="offset"/> der Struktur verweist (0 = ungesetzt).</summary>
    Private Shared Function TextAt(raw As Byte(), start As Integer, length As Integer,
                            strings As List(Of String), offset As Integer) As String
        ' Older, shorter structures lack later fields, so a field beyond the length reads as
        ' empty.
        If offset >= length Then Return ""
        ' String indexes are 1-based. A value of 0 or one beyond the set yields an empty
        ' string.
        Dim index = raw(start + offset)
        Return If(index >= 1 AndAlso index <= strings.Count, strings(index - 1), "")
    End Function

    ''' <summary>Sind es gar Platzhalter-Identitäten (ausgerollte Images)?</summary>
    Public Shared Function IsPlaceholder(s As String) As Boolean
        If String.IsNullOrWhiteSpace(s) Then Return True
        Dim u = s.Trim().ToUpperInvariant()
        ' Short or near-uniform values such as "0000" or "ABAB" count as placeholders.
        If u.Length < 4 OrElse u.Distinct().Count() <= 2 Then Return True
        ' This is a substring match, so "TO BE FILLED BY O.E.M." is caught by "O.E.M".
        Return {"O.E.M", "DEFAULT STRING", "NOT SPECIFIED", "NOT APPLICABLE", "NOT AVAILABLE",
            "SERIAL NUMBER", "BASE BOARD SERIAL", "SYSTEM SERIAL", "UNKNOWN", "INVALID",
            "EMPTY", "123456789"}.Any(Function(k) u.Contains(k))
    End Function

    ''' <summary>Erkennt, ob der SMBIOS-String auf eine VM hinweist.</summary>
    Public Shared Function IsVirtualText(s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        ' Upper-casing makes the substring match case-insensitive.
        Dim u = s.ToUpperInvariant()
        Return {"VMWARE", "VIRTUALBOX", "INNOTEK", "QEMU", "KVM", "BOCHS", "PARALLELS",
        "VIRTUAL MACHINE", "AMAZON EC2", "GOOGLE COMPUTE", "HVM DOMU"}.Any(
            Function(k) u.Contains(k))
    End Function

    Private Shared Sub ReadTpm(info As DeviceInfo)
        ' Schritt 1: ist überhaupt ein (funktionsfähiges) TPM aktiv? Das Ergebnis dient
        ' nur der Auskunft in TpmVersion.
        Try
            Dim tpmInfo As New TPM_DEVICE_INFO
            Dim result = Tbsi_GetDeviceInfo(Marshal.SizeOf(Of TPM_DEVICE_INFO)(), tpmInfo)

            ' A non-zero result means no usable TPM. TpmVersion is informational only, and
            ' step 2 runs regardless.
            If result <> 0 Then
                info.TpmVersion = "keines aktiv"
            ElseIf tpmInfo.tpmVersion = 2 Then
                info.TpmVersion = "2.0"
            ElseIf tpmInfo.tpmVersion = 1 Then
                info.TpmVersion = "1.2"
            Else
                info.TpmVersion = "unbekannt"
            End If
        Catch ex As DllNotFoundException
            info.TpmVersion = "unbekannt"
        Catch ex As EntryPointNotFoundException
            info.TpmVersion = "unbekannt"

        End Try

        ' Schritt 2: das Endorsement — bevorzugt aus dem Plattform-Kryptoanbieter, sonst
        ' aus der Registrierung. Ist alles zu, zählt es einfach nicht.

        Dim knownIssueNote As List(Of String) = New List(Of String)

        ' RsaModulus returns Nothing for a Nothing blob, so a failed read falls through to the
        ' registry.
        Dim modulus = RsaModulus(ReadPcpProperty("PCP_EKPUB", knownIssueNote))
        If modulus IsNot Nothing Then
            info.TpmSource = "lesbar über Plattform-Kryptoanbieter"
        Else
            ' Both sources go through RsaModulus, so the hash depends only on the modulus and
            ' not on where it was read.
            modulus = RsaModulus(ReadRegistryEk(knownIssueNote))
            If modulus IsNot Nothing Then info.TpmSource = "lesbar über Registrierung"
        End If
        If modulus Is Nothing Then
            ' Example: "nicht lesbar (Registrierung leer)".
            info.TpmSource = "nicht lesbar (" & String.Join(", ", knownIssueNote) & ")"
        Else
            ' NIE den rohen RSA-Modulus senden, nur seinen Hash: das Endorsement
            ' identifiziert reale Chip-Hardware, die ein Hersteller gerade nicht
            ' neu ausgibt — mit dem Modulus selbst hätte WelvoVio eigene Chip-IDs.
            info.Hashes.Tpm = HashOf("tpm", modulus)
        End If
    End Sub

    ''' <summary>Eigenschaft des Plattform-Kryptoanbieters (TPM), z. B. PCP_EKPUB; Nothing mit Notiz, wenn nicht lesbar.</summary>
    Private Shared Function ReadPcpProperty(name As String, notes As List(Of String)) As Byte()
        Dim provider As IntPtr
        Try
            If NCryptOpenStorageProvider(provider, "Microsoft Platform Crypto Provider", 0) <> 0 Then
                notes.Add("Plattform-Kryptoanbieter nicht verfuegbar")
                Return Nothing
            End If
            Dim size As Integer
            If NCryptGetProperty(provider, name, Nothing, 0, size, 0) <> 0 OrElse size <= 0 Then
                notes.Add("Plattform-Kryptoanbieter leer")
                Return Nothing
            End If
            Dim blob(size - 1) As Byte
            If NCryptGetProperty(provider, name, blob, size, size, 0) <> 0 Then
                notes.Add("Plattform-Kryptoanbieter leer")
                Return Nothing
            End If
            Return blob
        Catch ex As DllNotFoundException
            notes.Add("Plattform-Kryptoanbieter nicht verfuegbar")
            Return Nothing
        Catch ex As EntryPointNotFoundException
            notes.Add("Plattform-Kryptoanbieter nicht verfuegbar")
            Return Nothing
        Finally
            If provider <> IntPtr.Zero Then NCryptFreeObject(provider)
        End Try
    End Function

    ''' <summary>Endorsement-Public-Key aus der Registry; Struktur wie Plattform-Kryptoanbieter.</summary>
    Private Shared Function ReadRegistryEk(notes As List(Of String)) As Byte()
        Try
            Using key = Registry.LocalMachine.OpenSubKey(EndorsementKey)
                ' A missing key and a non-binary value both yield Nothing and the note
                ' "Registrierung leer".
                Dim blob = TryCast(key?.GetValue("EkPub"), Byte())
                If blob Is Nothing Then notes.Add("Registrierung leer")
                Return blob
            End Using
        Catch ex As System.Security.SecurityException
            notes.Add("Registrierung gesperrt")
            Return Nothing
        Catch ex As UnauthorizedAccessException
            notes.Add("Registrierung gesperrt")
            Return Nothing
        End Try
    End Function

    ''' <summary>RSA-Modulus des Endorsement-Public-Key bzw. Nothing, wenn der Inhalt
    ''' ungültig oder ein unbrauchbarer Platzhalter ist.</summary>
    Public Shared Function RsaModulus(blob As Byte()) As Byte()
        ' BCRYPT_RSAKEY_BLOB: Magic ("RSA1"), BitLength, cbPublicExp, cbModulus,
        ' cbPrime1, cbPrime2 (je DWORD), dann Exponent und Modulus.
        If blob Is Nothing OrElse blob.Length < 24 OrElse BitConverter.ToInt32(blob, 0) <> &H31415352 Then Return Nothing
        ' The exponent length is at offset 8 and the modulus length at offset 12. The 24-byte
        ' header precedes the exponent.
        Dim expLength = BitConverter.ToInt32(blob, 8)
        Dim modLength = BitConverter.ToInt32(blob, 12)
        ' Example: a 2048-bit key has a 256-byte modulus. With a 3-byte exponent, the modulus
        ' covers bytes 27 to 282, so the blob needs at least 283 bytes.
        If expLength < 1 OrElse expLength > 64 OrElse modLength < 128 OrElse modLength > 1024 OrElse
    24 + expLength + modLength > blob.Length Then Return Nothing
        Dim modulus = blob.Skip(24 + expLength).Take(modLength).ToArray()
        ' A modulus with at most two distinct byte values is treated as a placeholder.
        Return If(modulus.Distinct().Count() <= 2, Nothing, modulus)
    End Function

End Class
