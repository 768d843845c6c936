' Wraps the indexer's PostgreSQL access. It covers file rows in files, their text chunks and
' full-text vectors in file_chunks, the word list in words with its cleanup queue word_check, the
' resumable cursor in word_scan, and the single status row in indexer_status. Each public method
' opens its own connection from _db.DataSource, and methods that change several tables do so
' inside one transaction. UpsertFileAsync adds new lexemes to words as chunks are written, and
' BackfillWordsAsync fills words for existing rows in id-ordered slices. DeleteOutsideAsync queues
' the words of removed files in word_check, and PurgeWordsAsync later drops each one that no chunk
' still contains. Single paths are matched by PathUtil.Key, and subtrees by PathUtil.PrefixKey
' with the ^@ starts-with operator.
Imports System.IO
Imports System.Text.Json
Imports Npgsql
Imports NpgsqlTypes

Public Class IndexRepository
    ''' <summary>Untere Schranke für geschriebene Worttoken — bewusste Schwelle:
    ''' nur echte, sinnvolle Worte gelangen in words/word_check.</summary>
    Public Const MinWordLength As Integer = 4
    ''' <summary>
    ''' Upper end of the inclusive length window that WordsSql and the word_check insert in
    ''' DeleteOutsideAsync both apply, so neither a 3-character nor a 61-character token ever
    ''' reaches those tables.
    ''' </summary>
    Public Const MaxWordLength As Integer = 60
    ''' <summary>
    ''' The only source of connections; every method opens one in a Using block, so no connection
    ''' outlives a call.
    ''' </summary>
    Private ReadOnly _db As Database
    Public Sub New(db As Database)
        _db = db
    End Sub

    ' .NET-DateTime hat 100-ns-Genauigkeit, PostgreSQL nur 1 µs: ohne Abschneiden
    ' stimmen indexed_at/modified über Neu-Lesen nicht überein (Set-Gleichheit).
    Public Shared Function TruncateToMicroseconds(value As Date) As Date
        ' Removes the sub-microsecond part by subtracting Ticks Mod 10 (TicksPerMicrosecond): a
        ' value whose ticks end in ...4567 becomes ...4560. The result is always marked Utc
        ' whatever Kind the input had, so callers must pass a UTC value.
        Return New Date(value.Ticks - value.Ticks Mod TimeSpan.TicksPerMicrosecond, DateTimeKind.Utc)
    End Function

    ''' <summary>
    ''' Applied to every chunk in UpsertFileAsync before insert; a Nothing chunk becomes an empty
    ''' string rather than a NULL content row.
    ''' </summary>
    Private Shared Function CleanText(s As String) As String
        ' Postgres-text kann kein NUL; manche Extraktoren (z. B. RTF) liefern aber
        ' eingebettete NULs → Insert schlüge fehl.
        Return If(s Is Nothing, "", s.Replace(ChrW(0), " "c))
    End Function

    ''' <summary>NpgsqlParameter mit DBNull statt .NET-Nothing: ein explizites
    ''' DBNull.Value macht NULL zuverlässig.</summary>
    Private Shared Function NullableParam(name As String, type As NpgsqlDbType, value As Object) As NpgsqlParameter
        ' If(value, DBNull.Value) turns Nothing, including an empty nullable produced by a ?.
        ' chain, into DBNull; the NpgsqlDbType is given explicitly because DBNull carries no type
        ' from which it could be inferred.
        Return New NpgsqlParameter(name, type) With {.Value = If(value, DBNull.Value)}
    End Function

    ''' <summary>In-place-Backfill der Wortliste (words) aus file_chunks: trägt nur die
    ''' neuen Tokens hinzu; idempotent. Keine eigene Transaktion: der Aufrufer bündelt.</summary>
    Private Shared Function WordsSql(chunkFilter As String) As String
        ' chunkFilter is spliced in as raw SQL, so callers pass fixed fragments whose values
        ' arrive as parameters (@id, @last, @upper). Only lexemes with MinWordLength to
        ' MaxWordLength characters and at least one letter are kept, so a token such as 12345 is
        ' dropped. NOT EXISTS skips words already present, and ON CONFLICT DO NOTHING absorbs a
        ' row added concurrently in between.
        Return $"INSERT INTO words (word)
                 SELECT w FROM (SELECT DISTINCT unnest(tsvector_to_array(tsv)) AS w FROM file_chunks WHERE {chunkFilter}) t
                 WHERE length(w) BETWEEN {MinWordLength} AND {MaxWordLength} AND w ~ '[[:alpha:]]'
                   AND NOT EXISTS (SELECT 1 FROM words x WHERE x.word = t.w)
                 ORDER BY w ON CONFLICT DO NOTHING"
    End Function

    ''' <summary>
    ''' Returns the number of files rows removed for that key, 0 if the path was not indexed.
    ''' </summary>
    Public Async Function DeleteFileAsync(fullPath As String, Optional ct As Threading.CancellationToken = Nothing) As Task(Of Integer)
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            Using cmd = New NpgsqlCommand("DELETE FROM files WHERE path_key = @key", cn)
                cmd.Parameters.AddWithValue("key", PathUtil.Key(fullPath))
                Return Await cmd.ExecuteNonQueryAsync(ct)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Removes every file whose key starts with the folder's prefix key, that is the whole subtree,
    ''' and returns how many rows went.
    ''' </summary>
    Public Async Function DeleteUnderAsync(folder As String, Optional ct As Threading.CancellationToken = Nothing) As Task(Of Integer)
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            Using cmd = New NpgsqlCommand("DELETE FROM files WHERE path_key ^@ @prefix", cn)
                cmd.Parameters.AddWithValue("prefix", PathUtil.PrefixKey(folder))
                Return Await cmd.ExecuteNonQueryAsync(ct)
            End Using
        End Using
    End Function

    Public Async Function DeleteManyAsync(pathKeys As IEnumerable(Of String), Optional ct As Threading.CancellationToken = Nothing) As Task(Of Integer)
        Dim keys = pathKeys.ToArray()
        ' An empty list returns 0 without opening a connection.
        If keys.Length = 0 Then Return 0
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            Using cmd = New NpgsqlCommand("DELETE FROM files WHERE path_key = ANY(@keys)", cn)
                ' The keys go as one array parameter, so a single statement handles any number of
                ' paths.
                cmd.Parameters.AddWithValue("keys", keys)
                Return Await cmd.ExecuteNonQueryAsync(ct)
            End Using
        End Using
    End Function

    ''' <summary>Pfadwechsel ohne Neuextraktion: alle Pfadspalten innerhalb einer
    ''' Transaktion auf den neuen Prefix umschreiben (statt Delete + Kaltstart).</summary>
    Public Async Function RenameAsync(oldPath As String, newPath As String, Optional ct As Threading.CancellationToken = Nothing) As Task(Of Integer)
        ' Name, folder and extension are derived exactly as in UpsertFileAsync, so a renamed row
        ' matches one freshly inserted under the new path; a path with no directory part gets an
        ' empty folder.
        Dim newName = Path.GetFileName(newPath)
        Dim newFolder = If(Path.GetDirectoryName(newPath), "")
        Dim newExt = Path.GetExtension(newPath).ToLowerInvariant()
        Dim total = 0
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            Using tx = Await cn.BeginTransactionAsync(ct)

                ' Eine bereits unter dem neuen Pfad indexierte Datei würde den
                ' Unique-Index auf path_key für die umbenannte Zeile blockieren.
                Using delSame = New NpgsqlCommand(
                    "DELETE FROM files WHERE path_key = @newkey AND path_key <> @oldkey", cn, tx)
                    ' The <> guard stops this step from deleting the row being renamed when old
                    ' and new path map to the same key; its row count is not added to the result.
                    delSame.Parameters.AddWithValue("newkey", PathUtil.Key(newPath))
                    delSame.Parameters.AddWithValue("oldkey", PathUtil.Key(oldPath))
                    Await delSame.ExecuteNonQueryAsync(ct)
                End Using

                ' Covers oldPath being a file: its row is rewritten in place, so its id and chunks
                ' stay attached without re-extraction.
                Using u1 = New NpgsqlCommand(
                    "UPDATE files SET path = @path, path_key = @key, name = @name, folder = @folder, extension = @ext
                     WHERE path_key = @oldkey", cn, tx)
                    u1.Parameters.AddWithValue("path", newPath)
                    u1.Parameters.AddWithValue("key", PathUtil.Key(newPath))
                    u1.Parameters.AddWithValue("name", newName)
                    u1.Parameters.AddWithValue("folder", newFolder)
                    u1.Parameters.AddWithValue("ext", newExt)
                    u1.Parameters.AddWithValue("oldkey", PathUtil.Key(oldPath))
                    total += Await u1.ExecuteNonQueryAsync(ct)
                End Using

                ' Covers oldPath being a folder: every row below it has the old leading part of
                ' path and folder replaced, and path_key is rebuilt with lower() in SQL rather
                ' than through PathUtil.Key. A plain file rename matches nothing here.
                Using u2 = New NpgsqlCommand(
                    "UPDATE files SET
                        path   = @newprefix || substr(path, @cut),
                        folder = @newfolderprefix || substr(folder, @cutfolder),
                        path_key = lower(@newprefix || substr(path, @cut))
                     WHERE path_key ^@ @oldprefix", cn, tx)
                    ' Worked example: oldPath C:\A gives oldP C:\A\ (5 characters), so cut is 6,
                    ' and substr(path, 6) of C:\A\x.txt is x.txt, since substr counts from 1. With
                    ' newPath D:\B the result is D:\B\x.txt. TrimEnd first keeps a trailing
                    ' backslash in the input from being doubled.
                    Dim oldP = oldPath.TrimEnd("\"c) & "\"
                    Dim newP = newPath.TrimEnd("\"c) & "\"
                    u2.Parameters.AddWithValue("newprefix", newP)
                    u2.Parameters.AddWithValue("cut", oldP.Length + 1)
                    u2.Parameters.AddWithValue("newfolderprefix", newPath.TrimEnd("\"c))
                    ' The folder column has no trailing backslash, so this cut is one shorter:
                    ' C:\A has length 4, cut is 5, folder C:\A\sub keeps \sub and becomes
                    ' D:\B\sub, and folder C:\A keeps the empty remainder and becomes D:\B.
                    u2.Parameters.AddWithValue("cutfolder", oldPath.TrimEnd("\"c).Length + 1)
                    u2.Parameters.AddWithValue("oldprefix", PathUtil.PrefixKey(oldPath))
                    total += Await u2.ExecuteNonQueryAsync(ct)
                End Using
                ' The delete and both updates become visible together, or none of them if any step
                ' throws before this point.
                Await tx.CommitAsync(ct)
                ' Counts rows renamed by u1 and u2 only.
                Return total
            End Using
        End Using
    End Function

    ''' <summary>Zustand je Pfad-Key unter einem Ordner (inkl. failed/excluded —
    ''' sonst re-Queued der Reconcile jede übersprungene Datei bei jedem Sweep).</summary>
    Public Async Function GetStatesUnderAsync(folder As String, Optional ct As Threading.CancellationToken = Nothing) As Task(Of Dictionary(Of String, FileState))
        ' Ordinal comparison matches keys exactly as stored in path_key.
        Dim result As New Dictionary(Of String, FileState)(StringComparer.Ordinal)
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            Using cmd = New NpgsqlCommand("SELECT path_key, size, modified, status FROM files WHERE path_key ^@ @prefix", cn)
                cmd.Parameters.AddWithValue("prefix", PathUtil.PrefixKey(folder))
                Using rd = Await cmd.ExecuteReaderAsync(ct)
                    While Await rd.ReadAsync(ct)
                        ' A repeated key would overwrite rather than throw; Kind is set to Utc so
                        ' the value lines up with the UTC timestamps written through
                        ' TruncateToMicroseconds.
                        result(rd.GetString(0)) = New FileState With {
                            .Size = rd.GetInt64(1),
                            .ModifiedUtc = DateTime.SpecifyKind(rd.GetDateTime(2), DateTimeKind.Utc),
                            .Status = CType(rd.GetInt16(3), IndexStatus)
                        }
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>IDs aller Dateien, die unter keinem Root liegen oder unter einem
    ''' ausgeschlossenen Ordner.</summary>
    Public Async Function GetIdsOutsideRootsAsync(roots As IEnumerable(Of String), excluded As IEnumerable(Of String), Optional ct As Threading.CancellationToken = Nothing) As Task(Of List(Of Long))
        Dim ids As New List(Of Long)
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            Using cmd = New NpgsqlCommand(
                $"SELECT f.id FROM files f WHERE {OutsideSql} ORDER BY f.id", cn)
                ' The scope test runs its unnest subqueries for each files row, so a 600-second
                ' timeout is set for large tables.
                cmd.CommandTimeout = 600
                AddScope(cmd, roots, excluded)
                Using rd = Await cmd.ExecuteReaderAsync(ct)
                    While Await rd.ReadAsync(ct)
                        ids.Add(rd.GetInt64(0))
                    End While
                End Using
            End Using
        End Using
        Return ids
    End Function

    ''' <summary>
    ''' A file is outside when its key starts with none of the root prefixes, or with any excluded
    ''' prefix. With root C:\Docs and exclusion C:\Docs\Tmp, a file under C:\Other fails the first
    ''' test and one under C:\Docs\Tmp hits the second. An empty roots array makes every file
    ''' outside. The alias f must be bound by the enclosing query.
    ''' </summary>
    Private Const OutsideSql As String = "(NOT EXISTS (SELECT 1 FROM unnest(@prefixes) AS p(x) WHERE f.path_key ^@ p.x)
          OR EXISTS (SELECT 1 FROM unnest(@excluded) AS e(x) WHERE f.path_key ^@ e.x))"

    Private Shared Sub AddScope(cmd As NpgsqlCommand, roots As IEnumerable(Of String), excluded As IEnumerable(Of String))
        cmd.Parameters.AddWithValue("prefixes", roots.Select(Function(r) PathUtil.PrefixKey(r)).ToArray())
        cmd.Parameters.AddWithValue("excluded", If(excluded, Array.Empty(Of String)).Select(Function(r) PathUtil.PrefixKey(r)).ToArray())
    End Sub

    Public Async Function DeleteOutsideAsync(ids As IEnumerable(Of Long), roots As IEnumerable(Of String), excluded As IEnumerable(Of String),
                                             Optional ct As Threading.CancellationToken = Nothing) As Task(Of Integer)
        ' Materialized once because the same array is bound to both statements.
        Dim arr = ids.ToArray()
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            Using tx = Await cn.BeginTransactionAsync(ct)
                ' Wörter der zu löschenden Dateien als Prüfkandidaten nach word_check,
                ' sonst prüft der Purge sie nie (das DELETE unten entfernt die tsvs).
                Using backfill = New NpgsqlCommand(
                    $"INSERT INTO word_check (word)
                      SELECT w FROM (SELECT DISTINCT unnest(tsvector_to_array(c.tsv)) AS w
                                     FROM file_chunks c JOIN files f ON f.id = c.file_id WHERE f.id = ANY(@ids) AND {OutsideSql}) t
                      WHERE length(w) BETWEEN {MinWordLength} AND {MaxWordLength} AND w ~ '[[:alpha:]]'
                      ORDER BY w ON CONFLICT DO NOTHING", cn, tx)
                    backfill.CommandTimeout = 600
                    backfill.Parameters.AddWithValue("ids", arr)
                    AddScope(backfill, roots, excluded)
                    Await backfill.ExecuteNonQueryAsync(ct)
                End Using
                Dim total As Integer
                ' Scope is tested again instead of trusting the ids alone, so a file that came
                ' back into scope after GetIdsOutsideRootsAsync is kept.
                Using cmd = New NpgsqlCommand($"DELETE FROM files f WHERE f.id = ANY(@ids) AND {OutsideSql}", cn, tx)
                    cmd.CommandTimeout = 600
                    cmd.Parameters.AddWithValue("ids", arr)
                    AddScope(cmd, roots, excluded)
                    total = Await cmd.ExecuteNonQueryAsync(ct)
                End Using
                Await tx.CommitAsync(ct)
                ' Returns deleted files rows, not chunk or word counts.
                Return total
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Empties all four tables in one statement; word_scan and indexer_status are not listed and
    ''' keep their rows.
    ''' </summary>
    Public Async Function ClearAsync(Optional ct As Threading.CancellationToken = Nothing) As Task
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            ' TRUNCATE nimmt ein ACCESS EXCLUSIVE über alle genannten Tabellen.
            Using cmd = New NpgsqlCommand("TRUNCATE files, file_chunks, words, word_check", cn)
                cmd.CommandTimeout = 600
                Await cmd.ExecuteNonQueryAsync(ct)
            End Using
        End Using
    End Function

    ''' <summary>Prüft bis zu count Kandidaten aus word_check: löscht aus words jene, die in
    ''' keinem file_chunks-tsv mehr vorkommen, und entfernt die geprüften Kandidaten aus word_check.
    ''' Die Tabelle words ist dabei mit SHARE ROW EXCLUSIVE gesperrt. True, wenn Kandidaten
    ''' verarbeitet wurden.</summary>
    Public Async Function PurgeWordsAsync(count As Integer, Optional ct As Threading.CancellationToken = Nothing) As Task(Of Boolean)
        ' Each call removes its candidates from word_check, so callers can repeat it with a batch
        ' size until it returns False.
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            Dim words As New List(Of String)
            ' Read outside the transaction and without ORDER BY, so the planner decides which
            ' candidates form the batch; count only bounds its size.
            Using sel = New NpgsqlCommand("SELECT word FROM word_check LIMIT @n", cn)
                sel.Parameters.AddWithValue("n", count)
                Using rd = Await sel.ExecuteReaderAsync(ct)
                    While Await rd.ReadAsync(ct)
                        words.Add(rd.GetString(0))
                    End While
                End Using
            End Using
            If words.Count = 0 Then Return False
            Using tx = Await cn.BeginTransactionAsync(ct)
                ' SET LOCAL lasts only until this transaction ends and pushes the planner toward
                ' index scans for the tsv match. SHARE ROW EXCLUSIVE conflicts with the ROW
                ' EXCLUSIVE lock taken by INSERT, so a concurrent WordsSql insert into words waits
                ' for the commit instead of adding a word while it is being judged unused.
                Using al = New NpgsqlCommand("SET LOCAL enable_seqscan = off; LOCK TABLE words IN SHARE ROW EXCLUSIVE MODE", cn, tx)
                    al.CommandTimeout = 600
                    Await al.ExecuteNonQueryAsync(ct)
                End Using
                ' unnest pairs each word with its query text by position; a word is deleted only
                ' if no chunk's tsv matches it, and candidates no longer present in words change
                ' nothing.
                Using del = New NpgsqlCommand(
                    "DELETE FROM words w USING unnest(@words, @queries) AS c(word, q)
                     WHERE w.word = c.word AND NOT EXISTS (SELECT 1 FROM file_chunks f WHERE f.tsv @@ c.q::tsquery)", cn, tx)
                    del.CommandTimeout = 600
                    del.Parameters.AddWithValue("words", words.ToArray())
                    ' The tsquery text for each word is built by QueryParser.QuoteLexeme and cast
                    ' in SQL, so the word never becomes part of the statement text.
                    del.Parameters.AddWithValue("queries", words.Select(Function(w) QueryParser.QuoteLexeme(w)).ToArray())
                    Await del.ExecuteNonQueryAsync(ct)
                End Using
                ' Every selected candidate leaves word_check whether or not it was deleted from
                ' words; a still-used word is checked again only after it is queued anew.
                Using upg = New NpgsqlCommand("DELETE FROM word_check WHERE word = ANY(@words)", cn, tx)
                    upg.Parameters.AddWithValue("words", words.ToArray())
                    Await upg.ExecuteNonQueryAsync(ct)
                End Using
                Await tx.CommitAsync(ct)
            End Using
            Return True
        End Using
    End Function

    ''' <summary>Anzahl der versuchsweise aufzuräumenden Wörter (word_check).</summary>
    Public Async Function CountWordCheckAsync(Optional ct As Threading.CancellationToken = Nothing) As Task(Of Long)
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            Using cmd = New NpgsqlCommand("SELECT count(*) FROM word_check", cn)
                ' count(*) arrives as a bigint and is converted with CLng.
                Return CLng(Await cmd.ExecuteScalarAsync(ct))
            End Using
        End Using
    End Function

    Public Async Function VacuumAsync(Optional ct As Threading.CancellationToken = Nothing) As Task
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            ' VACUUM cannot run inside a transaction block, so it is sent alone; CommandTimeout 0
            ' lets it run without a time limit.
            Using cmd = New NpgsqlCommand("VACUUM (ANALYZE) files, file_chunks, words", cn)
                cmd.CommandTimeout = 0
                Await cmd.ExecuteNonQueryAsync(ct)
            End Using
        End Using
    End Function

    Public Async Function GetContentAsync(fileId As Long, Optional ct As Threading.CancellationToken = Nothing) As Task(Of String)
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            ' Rebuilds the extracted text by joining chunks in chunk_no order with no separator; a
            ' file without chunks aggregates to NULL, which the type test below turns into an
            ' empty string.
            Using cmd = New NpgsqlCommand("SELECT string_agg(content, '' ORDER BY chunk_no) FROM file_chunks WHERE file_id = @id", cn)
                cmd.Parameters.AddWithValue("id", fileId)
                Dim r = Await cmd.ExecuteScalarAsync(ct)
                Return If(TypeOf r Is String, CStr(r), "")
            End Using
        End Using
    End Function

    Public Async Function CountFilesAsync(Optional ct As Threading.CancellationToken = Nothing) As Task(Of Long)
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            Using cmd = New NpgsqlCommand("SELECT count(*) FROM files", cn)
                Return CLng(Await cmd.ExecuteScalarAsync(ct))
            End Using
        End Using
    End Function

    Public Async Function WriteStatusAsync(st As IndexerStatus, Optional ct As Threading.CancellationToken = Nothing) As Task
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            ' Only the row with id 1 is updated; if that row is absent the call changes nothing
            ' and raises no error.
            Using cmd = New NpgsqlCommand(
                "UPDATE indexer_status SET state = @s, queue_length = @q, last_file = @f, last_error = @e, version = @v, updated_at = now(),
                        progress_done = @pd, progress_total = @pt, active_workers = @aw, scan_folder = @sf, scan_files = @sn,
                        batch_started = @bs, roots = @r
                 WHERE id = 1", cn)
                ' State and Version fall back to empty strings, while LastFile, LastError and
                ' ScanFolder are written as NULL when Nothing.
                cmd.Parameters.AddWithValue("s", If(st.State, ""))
                cmd.Parameters.AddWithValue("q", st.QueueLength)
                cmd.Parameters.Add(New NpgsqlParameter("f", NpgsqlDbType.Text) With {.Value = If(CObj(st.LastFile), DBNull.Value)})
                cmd.Parameters.Add(New NpgsqlParameter("e", NpgsqlDbType.Text) With {.Value = If(CObj(st.LastError), DBNull.Value)})
                cmd.Parameters.AddWithValue("v", If(st.Version, ""))
                cmd.Parameters.AddWithValue("pd", st.ProgressDone)
                cmd.Parameters.AddWithValue("pt", st.ProgressTotal)
                cmd.Parameters.AddWithValue("aw", st.ActiveWorkers)
                cmd.Parameters.Add(New NpgsqlParameter("sf", NpgsqlDbType.Text) With {.Value = If(CObj(st.ScanFolder), DBNull.Value)})
                cmd.Parameters.AddWithValue("sn", st.ScanFiles)
                ' BatchStarted is stored as a UTC timestamptz; ReadStatusAsync converts it back to
                ' local time.
                cmd.Parameters.Add(New NpgsqlParameter("bs", NpgsqlDbType.TimestampTz) With {.Value = If(st.BatchStarted.HasValue, CObj(st.BatchStarted.Value.ToUniversalTime()), DBNull.Value)})
                ' Roots are stored as JSON text, and Nothing is serialized as an empty list, so
                ' ReadStatusAsync finds an empty array rather than a null.
                cmd.Parameters.Add(New NpgsqlParameter("r", NpgsqlDbType.Text) With {.Value = JsonSerializer.Serialize(If(st.Roots, New List(Of RootStatus)))})
                Await cmd.ExecuteNonQueryAsync(ct)
            End Using
        End Using
    End Function

    Public Async Function ReadStatusAsync(Optional ct As Threading.CancellationToken = Nothing) As Task(Of IndexerStatus)
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            ' The files count is computed live by a subquery instead of being kept in the status
            ' row.
            Using cmd = New NpgsqlCommand(
                "SELECT state, queue_length, last_file, last_error, updated_at, version, (SELECT count(*) FROM files),
                        progress_done, progress_total, active_workers, scan_folder, scan_files, batch_started, roots
                 FROM indexer_status WHERE id = 1", cn)
                Using rd = Await cmd.ExecuteReaderAsync(ct)
                    ' A missing status row yields a default IndexerStatus instead of an error.
                    If Not Await rd.ReadAsync(ct) Then Return New IndexerStatus()
                    Dim roots As New List(Of RootStatus)()
                    If Not rd.IsDBNull(13) Then
                        Try
                            ' A JSON null deserializes to Nothing, in which case the empty list is
                            ' kept.
                            roots = If(JsonSerializer.Deserialize(Of List(Of RootStatus))(rd.GetString(13)), roots)
                        Catch ex As JsonException
                            ' Ein korruptes Feld soll den GUI-Poll nicht killen.
                            ' Leere Rootliste bis zum nächsten Publish.
                        End Try
                    End If
                    ' Reader ordinals follow the column order of the SELECT above, so changing the
                    ' query means renumbering them; updated_at and batch_started come back in
                    ' local time.
                    Return New IndexerStatus With {
                        .State = If(rd.IsDBNull(0), "", rd.GetString(0)), .QueueLength = rd.GetInt32(1),
                        .LastFile = If(rd.IsDBNull(2), Nothing, rd.GetString(2)),
                        .LastError = If(rd.IsDBNull(3), Nothing, rd.GetString(3)),
                        .UpdatedAt = rd.GetDateTime(4).ToLocalTime(), .Version = If(rd.IsDBNull(5), Nothing, rd.GetString(5)),
                        .FilesTotal = rd.GetInt64(6),
                        .ProgressDone = rd.GetInt64(7), .ProgressTotal = rd.GetInt64(8), .ActiveWorkers = rd.GetInt32(9),
                        .ScanFolder = If(rd.IsDBNull(10), Nothing, rd.GetString(10)),
                        .ScanFiles = rd.GetInt64(11),
                        .BatchStarted = If(rd.IsDBNull(12), CType(Nothing, Date?), rd.GetDateTime(12).ToLocalTime()),
                        .Roots = roots
                    }
                End Using
            End Using
        End Using
    End Function

    Public Async Function UpsertFileAsync(rec As FileRecord, Optional ct As Threading.CancellationToken = Nothing) As Task
        Dim filePath = rec.Path
        Dim name = Path.GetFileName(filePath)
        Dim folder = If(Path.GetDirectoryName(filePath), "")
        Dim ext = Path.GetExtension(filePath).ToLowerInvariant()
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            Using tx = Await cn.BeginTransactionAsync(ct)

                Dim fileId As Long
                ' ON CONFLICT on path_key keeps the existing row and its id while overwriting
                ' every other column, so RETURNING id yields the same id for a re-indexed file and
                ' a new one for a first-time file.
                Using cmd = New NpgsqlCommand(
                    "INSERT INTO files (path, path_key, folder, name, extension, size, modified, indexed_at, status, ocr_used, error,
                                        latitude, longitude, taken_at, place_id, geo_country, geo_admin1, place_name)
                     VALUES (@path, @key, @folder, @name, @ext, @size, @mod, now(), @status, @ocr, @err,
                             @lat, @lon, @taken, @placeid, @country, @admin1, @placename)
                     ON CONFLICT (path_key) DO UPDATE SET
                        path = EXCLUDED.path, folder = EXCLUDED.folder, name = EXCLUDED.name, extension = EXCLUDED.extension,
                        size = EXCLUDED.size, modified = EXCLUDED.modified, indexed_at = now(),
                        status = EXCLUDED.status, ocr_used = EXCLUDED.ocr_used, error = EXCLUDED.error,
                        latitude = EXCLUDED.latitude, longitude = EXCLUDED.longitude, taken_at = EXCLUDED.taken_at,
                        place_id = EXCLUDED.place_id, geo_country = EXCLUDED.geo_country, geo_admin1 = EXCLUDED.geo_admin1,
                        place_name = EXCLUDED.place_name
                     RETURNING id", cn, tx)
                    Dim mi = rec.Media
                    Dim loc = rec.Place
                    ' Media and Place may be Nothing; the ?. chains then yield Nothing, and
                    ' NullableParam stores NULL for the geo, place and capture-time columns.
                    cmd.Parameters.Add(NullableParam("lat", NpgsqlDbType.Double, mi?.Latitude))
                    cmd.Parameters.Add(NullableParam("lon", NpgsqlDbType.Double, mi?.Longitude))
                    ' TakenAtUtc is truncated like modified so the stored value reads back
                    ' unchanged.
                    cmd.Parameters.Add(NullableParam("taken", NpgsqlDbType.TimestampTz, If(mi?.TakenAtUtc Is Nothing, CObj(Nothing), TruncateToMicroseconds(mi.TakenAtUtc.Value))))
                    cmd.Parameters.Add(NullableParam("placeid", NpgsqlDbType.Integer, loc?.Place.Id))
                    cmd.Parameters.Add(NullableParam("country", NpgsqlDbType.Text, loc?.Place.CountryCode))
                    cmd.Parameters.Add(NullableParam("admin1", NpgsqlDbType.Text, loc?.Place.Admin1Code))
                    cmd.Parameters.Add(NullableParam("placename", NpgsqlDbType.Text, loc?.DisplayName))
                    cmd.Parameters.AddWithValue("path", filePath)
                    cmd.Parameters.AddWithValue("key", PathUtil.Key(filePath))
                    cmd.Parameters.AddWithValue("folder", folder)
                    cmd.Parameters.AddWithValue("name", name)
                    cmd.Parameters.AddWithValue("ext", ext)
                    cmd.Parameters.AddWithValue("size", rec.Size)
                    cmd.Parameters.AddWithValue("mod", TruncateToMicroseconds(rec.ModifiedUtc))
                    cmd.Parameters.AddWithValue("status", CShort(rec.Status))
                    cmd.Parameters.AddWithValue("ocr", rec.OcrUsed)
                    cmd.Parameters.Add(New NpgsqlParameter("err", NpgsqlDbType.Text) With {.Value = If(CObj(rec.ErrorMessage), DBNull.Value)})
                    ' The id from RETURNING is needed below to replace this file's chunks.
                    fileId = CLng(Await cmd.ExecuteScalarAsync(ct))
                End Using

                ' Old chunks are removed first in every case, so a re-index never mixes old and
                ' new chunks, and a Nothing or empty Chunks list leaves the file with none.
                Using del = New NpgsqlCommand("DELETE FROM file_chunks WHERE file_id = @id", cn, tx)
                    del.Parameters.AddWithValue("id", fileId)
                    Await del.ExecuteNonQueryAsync(ct)
                End Using

                If rec.Chunks IsNot Nothing AndAlso rec.Chunks.Count > 0 Then
                    ' Chunks are numbered 0 to Count-1 in list order: with three chunks nums is
                    ' {0, 1, 2}, and unnest pairs it with texts by position.
                    Dim nums = Enumerable.Range(0, rec.Chunks.Count).ToArray()
                    Dim texts = rec.Chunks.Select(AddressOf CleanText).ToArray()
                    ' Each tsv joins the German configuration, which stems words, with the simple
                    ' configuration, which keeps them unstemmed, so either form can match a
                    ' search.
                    Using ins = New NpgsqlCommand(
                        "INSERT INTO file_chunks (file_id, chunk_no, content, tsv)
                         SELECT @id, t.n, t.c, to_tsvector('german', t.c) || to_tsvector('simple', t.c)
                         FROM unnest(@nums, @texts) AS t(n, c)", cn, tx)
                        ins.Parameters.AddWithValue("id", fileId)
                        ins.Parameters.AddWithValue("nums", nums)
                        ins.Parameters.AddWithValue("texts", texts)
                        Await ins.ExecuteNonQueryAsync(ct)
                    End Using
                    ' Neue Wörter aus file_chunks.tsv → words
                    Using backfill = New NpgsqlCommand(WordsSql("file_id = @id"), cn, tx)
                        ' Runs inside the same transaction, so the file's words reach words only
                        ' if its chunks are committed as well.
                        backfill.Parameters.AddWithValue("id", fileId)
                        Await backfill.ExecuteNonQueryAsync(ct)
                    End Using
                End If
                Await tx.CommitAsync(ct)
            End Using
        End Using
    End Function

    ''' <summary>Überträgt die Wörter der file_chunks des nächsten Abschnitts von bis zu files
    ''' Dateien (nach word_scan.last_id, höchstens bis target_id) nach words und schreibt
    ''' last_id fort. Gibt den Fortschritt in Prozent zurück (0–99, 100 = abgearbeitet).</summary>
    Public Async Function BackfillWordsAsync(files As Integer, ct As Threading.CancellationToken) As Task(Of Integer)
        ' Each call covers one id slice and moves the cursor forward, so callers repeat it until
        ' it returns 100.
        Using cn = Await _db.DataSource.OpenConnectionAsync(ct)
            Dim lastId As Long
            Dim targetId As Long
            Using scan = New NpgsqlCommand("SELECT last_id, target_id FROM word_scan WHERE id = 1", cn)
                Using rd = Await scan.ExecuteReaderAsync(ct)
                    ' With no cursor row there is nothing to scan, which is reported as finished.
                    If Not Await rd.ReadAsync(ct) Then Return 100
                    lastId = rd.GetInt64(0)
                    targetId = rd.GetInt64(1)
                End Using
            End Using
            If lastId >= targetId Then Return 100
            Dim upper As Long
            ' OFFSET files - 1 picks the files-th id after last_id as the inclusive upper end of
            ' the slice: with last_id 1000, files 500 and no gaps in the ids, upper is 1500.
            Using nx = New NpgsqlCommand("SELECT id FROM files WHERE id > @last AND id <= @target ORDER BY id OFFSET @n LIMIT 1", cn)
                nx.Parameters.AddWithValue("last", lastId)
                nx.Parameters.AddWithValue("target", targetId)
                nx.Parameters.AddWithValue("n", files - 1)
                ' When fewer than files ids remain, the query returns no row and the slice runs up
                ' to targetId.
                upper = CLng(If(Await nx.ExecuteScalarAsync(ct), targetId))
            End Using

            ' Word insert and cursor update commit together, so a failed slice is retried from the
            ' same last_id on the next call.
            Using tx = Await cn.BeginTransactionAsync(ct)
                Using backfill = New NpgsqlCommand(WordsSql("file_id > @last AND file_id <= @upper"), cn, tx)
                    backfill.CommandTimeout = 900
                    backfill.Parameters.AddWithValue("last", lastId)
                    backfill.Parameters.AddWithValue("upper", upper)
                    Await backfill.ExecuteNonQueryAsync(ct)
                End Using
                Using sc = New NpgsqlCommand("UPDATE word_scan SET last_id = @upper WHERE id = 1", cn, tx)
                    sc.Parameters.AddWithValue("upper", upper)
                    Await sc.ExecuteNonQueryAsync(ct)
                End Using
                Await tx.CommitAsync(ct)
            End Using
            ' Reports the share of targetId reached, capped at 99 until the end: upper 1500 of
            ' target 6000 gives 25, upper 5990 gives floor(99.83) = 99, and only upper >= targetId
            ' yields 100.
            Return If(upper >= targetId, 100, CInt(Math.Min(99, Math.Floor(100R * upper / targetId))))
        End Using
    End Function
End Class
