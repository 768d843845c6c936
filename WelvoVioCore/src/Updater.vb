Imports WelvoVio.Licensing

''' <summary>
''' Installer-Updates über das Kundenportal: Das Portal liefert ein
''' signiertes Manifest und die Installer-Datei.
''' </summary>
Public Class Updater

    Private ReadOnly _guard As LicenseGuard
    Private ReadOnly _current As Version

    Public Sub New(guard As LicenseGuard, currentVersion As Version)
        _guard = guard
        ' Major.Minor.Build -- Revision spielt keine Rolle
        _current = New Version(currentVersion.Major, currentVersion.Minor,
                               Math.Max(0, currentVersion.Build))
    End Sub

    ''' <summary>
    ''' Signiertes Update-Manifest abholen und prüfen. Nothing = kein
    ''' neueres Update oder Manifest nicht bestätigt.
    ''' </summary>
    Public Async Function CheckAsync() As Task(Of UpdateManifest)
        Dim info As PortalClient.UpdateInfo
        Using portal As New PortalClient(_guard.PortalUrl())
            info = Await portal.GetUpdateAsync(Nothing)
        End Using
        _guard.ApplyAddress(info.Address)
        Dim m = _guard.Verifier.VerifyUpdate(info.Update)
        If m Is Nothing Then Return Nothing
        ' The manifest version must be strictly greater. An equal version also returns
        ' Nothing.
        Return If(UpdateManifest.ParseVersion(m.Version) > _current, m, Nothing)
    End Function

    ''' <summary>
    ''' Installer herunterladen und prüfen: Größe und SHA-256-Summe müssen
    ''' zum signierten Manifest passen, sonst wird die Datei gelöscht.
    ''' Rückgabe: der geöffnete Lese-Stream der Datei.
    ''' </summary>
    Public Async Function DownloadAsync(u As UpdateManifest, folder As String, progress As IProgress(Of Double), ct As System.Threading.CancellationToken) As Task(Of IO.FileStream)
        ' Setups that are still locked are skipped silently, so a download is not stopped by
        ' an old file that cannot be deleted.
        IO.Directory.CreateDirectory(folder)
        ' alte Setups entfernen
        For Each t In IO.Directory.GetFiles(folder, "WelvoVio-Setup-*")
            Try
                IO.File.Delete(t)
            Catch ex As IO.IOException
            Catch ex As UnauthorizedAccessException
            End Try
        Next
        Dim dat = IO.Path.Combine(folder, u.File)
        Dim uebergeben = False
        Try
            Dim datei = New IO.FileStream(dat, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
            Try
                Using portal As New PortalClient(_guard.PortalUrl())
                    Await portal.DownloadAsync(u, datei, progress, ct)
                End Using
            Finally
                ' The write handle uses FileShare.None, so it must be closed before the same
                ' file can be reopened for reading.
                datei.Dispose()
            End Try
            Dim lesen = New IO.FileStream(dat, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Try
                Dim hash = Convert.ToHexString(Await Security.Cryptography.SHA256.HashDataAsync(lesen, ct)).ToLowerInvariant()
                ' Hex comparison ignores case, so the manifest may carry the hash in upper or
                ' lower case. A size mismatch alone is enough to reject the file.
                If lesen.Length <> u.Size OrElse Not String.Equals(hash, u.Sha256, StringComparison.OrdinalIgnoreCase) Then
                    Throw New PortalException("update_damaged", Nothing)
                End If
                ' Only from here on does the caller own the read stream and the file. Any
                ' earlier failure, including cancellation, disposes the stream and deletes the
                ' file. After hashing, the stream position is at the end of the file.
                uebergeben = True
                Return lesen
            Finally
                If Not uebergeben Then lesen.Dispose()
            End Try
        Finally
            If Not uebergeben Then
                Try
                    IO.File.Delete(dat)
                Catch ex As IO.IOException
                Catch ex As UnauthorizedAccessException
                End Try
            End If
        End Try
    End Function

End Class
