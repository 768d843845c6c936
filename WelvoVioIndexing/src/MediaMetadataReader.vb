Imports System.Globalization
Imports System.Text.RegularExpressions
Imports WelvoVio.Core
Imports MetadataExtractor
Imports MetadataExtractor.Formats.Exif
Imports MetadataExtractor.Formats.QuickTime

''' <summary>
''' Liest Aufnahmezeit und GPS-Position aus Fotos und Videos. Ganz ohne
''' Extraktions-Kontext, also ohne OCR, Zeichenlimit oder Zeitlimit — die
''' Ausgabe haengt nur von der Datei selbst ab.
''' </summary>
Public NotInheritable Class MediaMetadataReader
    ''' <summary>
    ''' Only shared members are used; the private constructor prevents instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Die ISO-6709-Koordinate: +48.2035+009.4315 (optional +HOHE).
    ''' Stammt aus Quicktime-Containern (mp4, mov) und von Handys.</summary>
    Private Shared ReadOnly Iso6709 As New Regex(
        "([+-]\d{1,2}(?:\.\d+)?)([+-]\d{1,3}(?:\.\d+)?)", RegexOptions.Compiled)

    ''' <summary>Aufnahmezeiten vor 1971 gelten als ungueltig (z. B. von
    ''' einer Kamera, deren Uhr nie gestellt wurde).</summary>
    Private Shared ReadOnly MinDate As New Date(1971, 1, 1, 0, 0, 0, DateTimeKind.Utc)

    ''' <summary>Liest Aufnahmezeit und Position einer Mediendatei.
    ''' Nothing, wenn die Datei keine Mediendatei ist oder weder Zeit noch
    ''' Position enthaelt.</summary>
    Public Shared Function Read(path As String) As MediaInfo
        Dim ext = System.IO.Path.GetExtension(path)
        ' Non-media extensions return Nothing before the file is opened.
        If Not MediaTypes.IsMedia(ext) Then Return Nothing

        Dim info As New MediaInfo()

        ' MetadataExtractor wirft bei kaputten Dateien gern eine Exception —
        ' eine unlesbare Datei ist kein Grund, den Prozess zum Absturz zu
        ' bringen.
        Dim directories As IReadOnlyList(Of Directory) = Nothing
        Try
            ' Any exception from the reader leaves directories as Nothing. The EXIF and
            ' QuickTime steps are then skipped, but the ©xyz scan below still runs for videos.
            directories = ImageMetadataReader.ReadMetadata(path)
        Catch ex As Exception
        End Try
        If directories IsNot Nothing Then
            For Each gps In directories.OfType(Of GpsDirectory)()
                Dim geo As GeoLocation = Nothing
                ' The first GPS directory with a usable non-zero position wins, and later ones
                ' are ignored.
                If gps.TryGetGeoLocation(geo) AndAlso Not geo.IsZero Then
                    SetLocation(info, geo.Latitude, geo.Longitude)
                    Exit For
                End If
            Next

            ' EXIF-Zeiten haben keine Zeitzone; sie werden als Ortszeit
            ' dieses Rechners gedeutet und nach UTC umgerechnet.
            For Each [sub] In directories.OfType(Of ExifSubIfdDirectory)()
                Dim dt As Date
                If [sub].TryGetDateTime(ExifDirectoryBase.TagDateTimeOriginal, dt) OrElse
                   [sub].TryGetDateTime(ExifDirectoryBase.TagDateTimeDigitized, dt) Then
                    ' For example, on a machine currently at UTC+2, a DateTimeOriginal of
                    ' 14:00 is stored as 12:00 UTC.
                    SetTime(info, DateTime.SpecifyKind(dt, DateTimeKind.Local).ToUniversalTime())
                    Exit For
                End If
            Next

            ' Values already taken from EXIF have priority; QuickTime metadata only fills what
            ' is still missing.
            For Each movie In directories.OfType(Of QuickTimeMetadataHeaderDirectory)()
                If Not info.HasLocation Then
                    ParseIso6709(info, movie.GetString(QuickTimeMetadataHeaderDirectory.TagGpsLocation)) ' Location (ISO 6709)
                End If
                If Not info.TakenAtUtc.HasValue Then
                    Dim dto As DateTimeOffset
                    Dim creation = movie.GetString(QuickTimeMetadataHeaderDirectory.TagCreationDate) ' Creation Date
                    If creation IsNot Nothing AndAlso
                       DateTimeOffset.TryParse(creation, CultureInfo.InvariantCulture, DateTimeStyles.None, dto) Then
                        SetTime(info, dto.UtcDateTime)
                    End If
                End If
            Next

            ' The movie header creation time is the last fallback for the time, and its value
            ' is treated as UTC.
            If Not info.TakenAtUtc.HasValue Then
                For Each hdr In directories.OfType(Of QuickTimeMovieHeaderDirectory)()
                    Dim utc As Date
                    If hdr.TryGetDateTime(QuickTimeMovieHeaderDirectory.TagCreated, utc) Then ' Created
                        SetTime(info, DateTime.SpecifyKind(utc, DateTimeKind.Utc))
                        Exit For
                    End If
                Next
            End If
        End If

        ' Manche Geraete schreiben die Position nur als ©xyz-Atom in die
        ' moov-Box; dann wird es direkt aus der Datei gelesen.
        If Not info.HasLocation AndAlso MediaTypes.Videos.Contains(ext) Then
            ' Only IOException is caught here; any other exception from the scan reaches the
            ' caller.
            Try
                ParseIso6709(info, FindXyzAtom(path))
            Catch ex As System.IO.IOException
            End Try
        End If

        ' A result with only a time or only a position is still returned.
        If Not info.HasLocation AndAlso Not info.TakenAtUtc.HasValue Then
            Return Nothing
        End If
        Return info
    End Function

    Private Shared Sub SetLocation(info As MediaInfo, lat As Double, lon As Double)
        ' Rejected coordinates are dropped silently and leave the previous values untouched,
        ' so a later source can still supply a position.
        If Double.IsNaN(lat) OrElse Double.IsNaN(lon) Then Return
        If Math.Abs(lat) > 90 OrElse Math.Abs(lon) > 180 Then Return
        If lat = 0 AndAlso lon = 0 Then Return 'Standard-Wert ohne GPS-Empfang — auf Null Grad kein Ort
        info.Latitude = lat
        info.Longitude = lon
    End Sub

    Private Shared Sub SetTime(info As MediaInfo, utc As Date)
        ' The accepted window runs from MinDate to two days after now. Times outside it are
        ' dropped, so a later source may still set the time.
        If utc < MinDate OrElse utc > DateTime.UtcNow.AddDays(2) Then Return
        info.TakenAtUtc = utc
    End Sub

    ''' <summary>Zerlegt ISO-6709-Koordinaten ("+48.2+009.4" oder mit
    ''' Hoehe "+48.2345+016.3167+110.958") in die Position. Die Hoehe
    ''' wird ignoriert.</summary>
    Public Shared Sub ParseIso6709(info As MediaInfo, value As String)
        If String.IsNullOrEmpty(value) Then Return
        ' The regex is unanchored and the altitude is not captured. For example,
        ' "+48.2345+016.3167+110.958/" gives 48.2345 and 16.3167.
        Dim m = Iso6709.Match(value)
        If m.Success Then
            SetLocation(info,
                        Double.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture),
                        Double.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture))
        End If
    End Sub

    ''' <summary>Sucht das Quicktime-Atom "©xyz". Geht die Boxen der obersten
    ''' Ebene direkt auf der Platte durch, liest die moov-Box (hoechstens
    ''' 16 MB) in einen Puffer und durchsucht diesen.</summary>
    Public Shared Function FindXyzAtom(path As String) As String
        Using fs As New System.IO.FileStream(path, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read Or System.IO.FileShare.Write Or System.IO.FileShare.Delete)
            Dim head(15) As Byte
            Dim pos As Long = 0
            ' Each top-level box header is a 32-bit big-endian size followed by a 4-character
            ' type.
            While pos + 8 <= fs.Length
                fs.Position = pos
                If fs.Read(head, 0, 8) < 8 Then Exit While
                Dim size As Long = ReadUInt32BE(head, 0)
                Dim type = Text.Encoding.ASCII.GetString(head, 4, 4)
                Dim headerLen As Integer = 8
                ' A size of 1 means a 64-bit size follows in the next 8 bytes, which makes the
                ' header 16 bytes long.
                If size = 1 Then
                    If fs.Read(head, 8, 8) < 8 Then Exit While
                    size = CLng(ReadUInt32BE(head, 8)) << 32 Or ReadUInt32BE(head, 12)
                    headerLen = 16
                ElseIf size = 0 Then
                    ' A size of 0 means the box runs to the end of the file.
                    size = fs.Length - pos
                End If
                ' A size smaller than its own header would never move pos forward, so the walk
                ' stops instead.
                If size < headerLen Then Exit While
                If type = "moov" Then
                    ' moov ist klein; ein Puffer von bis zu 16 MB reicht.
                    Dim len = CInt(Math.Min(size - headerLen, 16 * 1024 * 1024))
                    Dim buf(len - 1) As Byte
                    fs.Position = pos + headerLen
                    ' Read may return fewer bytes than requested; only the bytes actually read
                    ' are searched.
                    Dim got = fs.Read(buf, 0, len)
                    Return FindXyzInBuffer(buf, got)
                End If
                ' Advancing by the whole box size skips large boxes such as media data without
                ' reading them.
                pos += size
            End While
        End Using
        Return Nothing
    End Function

    ''' <summary>Sucht das Atom im Puffer: "©xyz", zwei Bytes Laenge des
    ''' Werts, zwei Bytes Sprachcode, dann der Wert.</summary>
    Private Shared Function FindXyzInBuffer(buf As Byte(), length As Integer) As String
        For i = 4 To length - 8
            If buf(i) = &HA9 AndAlso buf(i + 1) = &H78 AndAlso
               buf(i + 2) = &H79 AndAlso buf(i + 3) = &H7A Then
                ' The value length is a big-endian 16-bit number. The 2-byte language code
                ' after it is skipped, so the value starts at i + 8. If the length runs past
                ' the buffer, the search continues with the next position.
                Dim len = (CInt(buf(i + 4)) << 8) Or buf(i + 5)
                Dim start = i + 8
                If len > 0 AndAlso start + len <= length Then
                    Return Text.Encoding.ASCII.GetString(buf, start, len)
                End If
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function ReadUInt32BE(b As Byte(), offset As Integer) As UInteger
        ' For example, bytes 00 00 01 00 give 256.
        Return (CUInt(b(offset)) << 24) Or (CUInt(b(offset + 1)) << 16) Or
               (CUInt(b(offset + 2)) << 8) Or b(offset + 3)
    End Function
End Class
