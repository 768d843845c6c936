Imports System.IO
Imports System.Threading
Imports WelvoVio.Core
Imports Microsoft.Extensions.Logging
Imports Microsoft.Win32.SafeHandles

''' <summary>Verarbeitet eine einzelne Datei: Textextraktion, bei Bild-Dateien
''' OCR nach Vorgabe der Einstellungen, Medien-Metadaten und Speichern im
''' Index. Ueberschreitet die Extraktion ihr Zeitlimit, wird die Datei als
''' Fehler vermerkt.</summary>
Public Class FileIndexer
    Private ReadOnly _repo As IndexRepository
    Private ReadOnly _log As ILogger
    Private _cfg As AppConfig
    Private _ocr As OcrService
    Private _byExtension As Dictionary(Of String, ITextExtractor)

    ' Zeitlimit einer einzelnen Extraktion
    Public Property ExtractionTimeout As TimeSpan = TimeSpan.FromMinutes(10)

    ''' <summary>Optionaler Geocoder, der Koordinaten in Ortsnamen umsetzt.</summary>
    Public Property Geocoder As ReverseGeocoder

    ''' <summary>Liefert zu einem Pfad das Token, unter dem die Datei
    ''' gelesen wird.</summary>
    Public Property TokenProvider As Func(Of String, SafeAccessTokenHandle)

    Public Sub New(repo As IndexRepository, cfg As AppConfig, log As ILogger)
        _repo = repo
        ' _log must be assigned before ApplyConfig, because ApplyConfig may log a warning.
        _log = log
        ApplyConfig(cfg)
    End Sub

    Public ReadOnly Property Ocr As OcrService
        Get
            Return _ocr
        End Get
    End Property

    ''' <summary>Uebernimmt neue Einstellungen und baut OCR-Dienst und
    ''' Extraktoren neu auf.</summary>
    Public Sub ApplyConfig(cfg As AppConfig)
        _cfg = cfg
        _ocr = If(cfg.OcrEnabled, New OcrService(cfg.OcrLanguages), Nothing)
        ' When OCR is off, _ocr is Nothing; AndAlso keeps IsAvailable from being read on it.
        If cfg.OcrEnabled AndAlso Not _ocr.IsAvailable Then
            _log.LogWarning("OCR aktiviert, aber keine OCR-Sprache installiert. Gescannte Dokumente werden nur ueber den Namen gefunden.")
        End If

        ' Reihenfolge wichtig: der erste Extraktor fuer eine Endung gewinnt, IFilter zuletzt
        Dim extractors As New List(Of ITextExtractor) From {
            New PlainTextExtractor(), New HtmlExtractor(), New OfficeExtractor(), New OpenDocumentExtractor(),
            New PdfExtractor(), New ImageOcrExtractor(), New IFilterExtractor(cfg.IFilterExtensions)
        }
        ' Lookups ignore case, so ".PDF" finds the same extractor as ".pdf".
        Dim byExt As New Dictionary(Of String, ITextExtractor)(StringComparer.OrdinalIgnoreCase)
        For Each ex In extractors
            For Each ext In ex.Extensions
                If Not byExt.ContainsKey(ext) Then byExt(ext) = ex
            Next
        Next
        ' The map is filled completely and then swapped in with one assignment, so
        ' FindExtractor never sees a half-built map.
        _byExtension = byExt
    End Sub

    Public Function FindExtractor(ext As String) As ITextExtractor
        Dim ex As ITextExtractor = Nothing
        ' An unknown extension returns Nothing, and the file is then only catalogued by name.
        _byExtension.TryGetValue(ext, ex)
        Return ex
    End Function

    ' Erkennt verschluesselte Pakete an der Meldung oder am Typnamen der Exception
    Private Shared Function IsEncryptedPackage(ex As Exception) As Boolean
        Dim msg = ex.Message
        ' Any message containing "password" counts as encrypted, which gives NameOnly
        ' instead of Error.
        Return msg.Contains("Encrypted packages are not supported", StringComparison.OrdinalIgnoreCase) OrElse
               msg.Contains("password", StringComparison.OrdinalIgnoreCase) OrElse
               ex.GetType().Name.Contains("Encrypt", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsSharingViolation(ex As IOException) As Boolean
        ' 32/33: Sharing Violation / Lock Violation
        Dim code = ex.HResult And &HFFFF
        Return code = &H20 OrElse code = &H21
    End Function

    ''' <summary>Indiziert eine Datei neu oder entfernt sie aus dem Index,
    ''' wenn sie nicht mehr existiert.</summary>
    Public Async Function ProcessAsync(path As String, ct As CancellationToken) As Task
        ' Without a TokenProvider the token is Nothing.
        Dim token = TokenProvider?.Invoke(path)
        Dim info = LoggedOnUser.RunAs(token,
            Function()
                Dim fi = New FileInfo(path)
                ' Refresh loads the attributes now, under the user's token. Exists, Length and
                ' LastWriteTimeUtc are read later from this loaded state.
                fi.Refresh()
                Return fi
            End Function)

        If Not info.Exists Then
            ' A missing file is only deleted from the index; no record is written for it.
            Await _repo.DeleteFileAsync(path, ct)
            Return
        End If

        ' The default status keeps files without an extractor, oversized files and files
        ' without text findable by name.
        Dim rec = New FileRecord() With {
            .Path = info.FullName,
            .Size = info.Length,
            .ModifiedUtc = info.LastWriteTimeUtc,
            .Status = IndexStatus.NameOnly
        }

        ' The settings are read once, so the size and text limits in this call come from one
        ' configuration even if ApplyConfig runs meanwhile.
        Dim cfg = _cfg
        Dim extractor = Me.FindExtractor(info.Extension)

        ' For example, MaxFileSizeMB = 100 allows up to 104,857,600 bytes; CLng keeps the
        ' product in Long.
        If extractor IsNot Nothing AndAlso info.Length <= cfg.MaxFileSizeMB * CLng(1024) * 1024 Then
            Using exCt = CancellationTokenSource.CreateLinkedTokenSource(ct)
                ' The linked source is cancelled either by the caller or after
                ' ExtractionTimeout. The catch clauses tell the two apart through
                ' ct.IsCancellationRequested.
                exCt.CancelAfter(ExtractionTimeout)
                Dim extractCtx As New ExtractionContext() With {
                    .MaxChars = cfg.MaxTextMB * 1024 * 1024,
                    .OcrEnabled = cfg.OcrEnabled,
                    .MaxOcrPages = cfg.MaxOcrPages,
                    .Ocr = _ocr,
                    .CancellationToken = exCt.Token
                }

                ' A sharing violation is rethrown as RetryLaterException, so no record is
                ' written on this pass.
                Try
                    Dim result = Await LoggedOnUser.RunAsAsync(token, Function() extractor.ExtractAsync(info.FullName, extractCtx))
                    If result IsNot Nothing Then
                        rec.Status = IndexStatus.Ok
                        rec.OcrUsed = result.OcrUsed
                        rec.Chunks = TextChunker.Split(result.Text, TextChunker.DefaultChunkSize)
                    End If
                Catch ex As IOException When IsSharingViolation(ex)
                    ' Gesperrt: beim naechsten Durchlauf erneut versuchen
                    Throw New RetryLaterException("Datei ist gesperrt", ex)
                Catch ex As OperationCanceledException When Not ct.IsCancellationRequested
                    ' This is reached only when the extraction timeout fired; cancellation by
                    ' the caller propagates. With 10 minutes the message reads "Zeitlimit von
                    ' 10 min ueberschritten".
                    rec.Status = IndexStatus.Error
                    rec.ErrorMessage = String.Format("Zeitlimit von {0:0} min ueberschritten", ExtractionTimeout.TotalMinutes)
                Catch ex As NoTextAvailableException
                    rec.Status = IndexStatus.NameOnly
                    rec.ErrorMessage = ex.Message
                    _log.LogDebug("Nur Dateiname fuer {Path}: {Message}", path, ex.Message)
                Catch ex As Exception When IsEncryptedPackage(ex)
                    ' Kennwortgeschuetzte Datei: nur ueber den Namen auffindbar, kein Fehler
                    rec.Status = IndexStatus.NameOnly
                    rec.ErrorMessage = "Datei ist kennwortgeschuetzt"
                Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                    ' Sonstiger Fehler: protokollieren
                    rec.Status = IndexStatus.Error
                    ' The encrypted-file check runs before this clause.
                    ' OperationCanceledException is excluded here so that cancellation
                    ' propagates.
                    rec.ErrorMessage = ex.GetType().Name & ": " & ex.Message
                    _log.LogWarning("Extraktion fehlgeschlagen fuer {Path}: {Type}: {Message}", path, ex.GetType().Name, ex.Message)
                End Try
            End Using
        End If

        ' Bei Fotos und Videos Aufnahmezeit und Ort lesen
        If MediaTypes.IsMedia(info.Extension) Then
            Try
                ' Media metadata is read even if text extraction failed or was skipped, and
                ' Read may return Nothing.
                rec.Media = LoggedOnUser.RunAs(token, Function() MediaMetadataReader.Read(info.FullName))
                If rec.Media IsNot Nothing AndAlso rec.Media.HasLocation AndAlso Me.Geocoder IsNot Nothing Then
                    ' Lookup returns Nothing when no place lies within MaxDistanceKm.
                    rec.Place = Me.Geocoder.Lookup(rec.Media.Latitude.Value, rec.Media.Longitude.Value)
                End If
            Catch ex As IOException When IsSharingViolation(ex)
                Throw New RetryLaterException("Datei ist gesperrt", ex)
            Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                ' Metadaten moegen beschaedigt sein; die Datei bleibt trotzdem im Index
                _log.LogDebug("Metadaten nicht lesbar {Path}: {Message}", path, ex.Message)
            End Try
        End If

        ' The record is written on every path except a missing file, a locked file and
        ' cancellation.
        Await _repo.UpsertFileAsync(rec, ct)
    End Function
End Class
