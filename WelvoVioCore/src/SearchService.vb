' Turns a free-text search with optional place and date filters into one PostgreSQL query over
' files, their text chunks and geo tables, runs it through Npgsql and maps each row to a
' SearchHit. QueryParser splits the text into terms, and each term gets its own indexed parameters
' (@w, @t, @g, @n), so the SQL fragments and the parameter loop must use the same indexes. Before
' the main query runs, InnerWordsAsync fills each term's @w value using the same open connection.
' With terms, candidate files are intersected across terms, ranked by name matches and content
' tiers, and capped. Without terms, only the filters and an ordering by distance or date apply.
Imports System.Globalization
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Keeps no state apart from the Database; each SearchAsync call opens and disposes its own
''' connection from its DataSource.
''' </summary>
Public Class SearchService
    Private Const EarthRadiusKm As Double = 6371.0
    Private ReadOnly _db As Database

    Public Sub New(db As Database)
        _db = db
    End Sub

    Public Function SearchAsync(input As String, limit As Integer, Optional ct As Threading.CancellationToken = Nothing) As Task(Of List(Of SearchHit))
        Return SearchAsync(New SearchQuery With {.Text = input, .Limit = limit}, ct)
    End Function

    Public Async Function SearchAsync(query As SearchQuery, Optional ct As Threading.CancellationToken = Nothing) As Task(Of List(Of SearchHit))
        Dim terms = QueryParser.Parse(query.Text)
        Dim hits = New List(Of SearchHit)()
        ' With no terms and no filter there is nothing to restrict on, so an empty list comes back
        ' without opening a connection.
        If terms.Count = 0 AndAlso Not query.HasFilter Then Return hits

        Dim sql = New StringBuilder()
        Dim filters = New List(Of String)()
        ' A typed SQL NULL keeps the distance column a double whether or not a center is given; it
        ' is spliced into the SELECT lists below.
        Dim distance = "NULL::double precision"

        If terms.Count > 0 Then
            ' hits: files whose name, content or place matches every term; q holds the
            ' text-search queries per term so the CTEs below can reference them as columns
            Dim qcols = New List(Of String)()
            ' Builds one parenthesised id set per term, where a term can match by name, chunk
            ' text, place, admin1 region or country region; INTERSECT later keeps only files that
            ' match every term.
            Dim intersect = New List(Of String)()
            For i = 0 To terms.Count - 1
                ' q: content filter, g: place names, e/s/p: ranking tiers, k: ranking query
                qcols.Add($"(to_tsquery('german', @g{i}) || to_tsquery('simple', @t{i}) || @w{i}::tsquery) AS q{i}, to_tsquery('simple', @g{i}) AS g{i}," &
                          $" to_tsquery('simple', @g{i}) AS e{i}, to_tsquery('german', @g{i}) AS s{i}, to_tsquery('simple', @t{i}) AS p{i}," &
                          $" (to_tsquery('german', @g{i}) || to_tsquery('simple', @t{i})) AS k{i}")
                ' @n{i} is the escaped term wrapped in %, so a name match is a case-insensitive
                ' substring match.
                intersect.Add($"(SELECT id FROM files WHERE name ILIKE @n{i} UNION SELECT c.file_id FROM file_chunks c, q WHERE c.tsv @@ q.q{i} UNION SELECT fg.id FROM files fg JOIN geo_places gp ON gp.id = fg.place_id, q WHERE gp.tsv @@ q.g{i} UNION SELECT fg.id FROM files fg JOIN geo_regions gr ON gr.code = fg.geo_admin1, q WHERE gr.tsv @@ q.g{i} UNION SELECT fg.id FROM files fg JOIN geo_regions gr ON gr.code = fg.geo_country, q WHERE gr.tsv @@ q.g{i})")
            Next
            ' q is a single-row CTE, and the comma joins against it let every subquery reuse its
            ' columns without repeating the to_tsquery calls.
            sql.AppendLine("WITH q AS (SELECT " & String.Join(", ", qcols) & "),")
            sql.AppendLine("hits AS (" & String.Join(" INTERSECT ", intersect) & ")")
        End If

        If query.Center IsNot Nothing Then
            ' Haversine great-circle distance from (@clat, @clon); least(1.0, …) keeps asin's
            ' argument in its domain when rounding pushes it just above 1. The radius is formatted
            ' invariantly so a comma decimal separator cannot enter the SQL.
            distance = $"(2 * {EarthRadiusKm.ToString(CultureInfo.InvariantCulture)} * asin(least(1.0, sqrt(" &
                       "power(sin(radians(f.latitude - @clat) / 2), 2) + " &
                       "cos(radians(@clat)) * cos(radians(f.latitude)) * power(sin(radians(f.longitude - @clon) / 2), 2)))))"
            ' cheap bounding-box pre-filter, then the exact great-circle distance
            filters.Add("f.latitude BETWEEN @latmin AND @latmax")
            filters.Add("f.longitude BETWEEN @lonmin AND @lonmax")
            filters.Add(distance & " <= @radius")
        End If
        ' COALESCE filters on capture time when present and falls back to modification time; the
        ' ORDER BY clauses use the same expression.
        If query.DateFrom IsNot Nothing Then filters.Add("COALESCE(f.taken_at, f.modified) >= @dfrom")
        If query.DateTo IsNot Nothing Then filters.Add("COALESCE(f.taken_at, f.modified) < @dto")

        ' Counts how many terms occur in the file name; terms "rome" and "beach" against
        ' "rome_beach.jpg" give 2. Without terms the count is the constant 0.
        Dim nameHitsExpr As String = If(terms.Count = 0, "0",
                String.Join(" + ", Enumerable.Range(0, terms.Count).Select(Function(i) $"(CASE WHEN f.name ILIKE @n{i} THEN 1 ELSE 0 END)")))

        If terms.Count > 0 Then
            ' tier: per term the best chunk match (exact 4, stemmed 3, plain phrase 2, any 1),
            ' summed per file; top = the limited candidates; core/fine = ts_rank_cd within a tier
            Dim tierParts = New List(Of String)()
            For i = 0 To terms.Count - 1
                ' A chunk emits one row for each tier it satisfies, so a chunk matching both e and
                ' s yields tiers 4 and 3 for that term.
                tierParts.Add($"SELECT c.file_id, {i} AS term, 4 AS t FROM file_chunks c, q WHERE c.tsv @@ q.e{i}" &
                                 $" UNION ALL SELECT c.file_id, {i}, 3 FROM file_chunks c, q WHERE c.tsv @@ q.s{i}" &
                                 $" UNION ALL SELECT c.file_id, {i}, 2 FROM file_chunks c, q WHERE c.tsv @@ q.p{i}" &
                                 $" UNION ALL SELECT c.file_id, {i}, 1 FROM file_chunks c, q WHERE c.tsv @@ q.q{i}")
            Next
            Dim tierUnion = String.Join(" UNION ALL ", tierParts)
            ' The inner GROUP BY keeps each term's best tier per file, and the outer one sums
            ' across terms. For example, best tiers 4 and 2 give t = 6, so t ranges from 1 to 4 ×
            ' the number of terms.
            sql.AppendLine($", tier AS MATERIALIZED (SELECT file_id, sum(t) AS t FROM (SELECT file_id, term, max(t) AS t FROM ({tierUnion}) x GROUP BY file_id, term) y GROUP BY file_id)")
            ' top applies the geo and date filters and the LIMIT before the costly ranking, so
            ' ts_rank_cd runs for at most @limit files; files without any chunk match get tier 0
            ' through the LEFT JOIN.
            sql.AppendLine($", top AS MATERIALIZED (SELECT f.id, {nameHitsExpr} AS name_hits, COALESCE(tr.t, 0) AS tier, {distance} AS distance")
            sql.AppendLine("    FROM files f JOIN hits h ON h.id = f.id LEFT JOIN tier tr ON tr.file_id = f.id")
            If filters.Count > 0 Then sql.AppendLine("    WHERE " & String.Join(" AND ", filters))
            ' name_hits first, then tier, newest as tiebreak
            sql.AppendLine("    ORDER BY name_hits DESC, tier DESC, COALESCE(f.taken_at, f.modified) DESC LIMIT @limit)")
            ' kOr ORs the k queries of all terms, so a chunk counts for fine ranking when it
            ' matches any term.
            Dim kOr = String.Join(" || ", Enumerable.Range(0, terms.Count).Select(Function(i) $"q.k{i}"))
            sql.AppendLine($", core AS MATERIALIZED (SELECT c.file_id, c.chunk_no FROM file_chunks c, q WHERE c.tsv @@ ({kOr}))")
            ' fine takes each top file's best-ranked matching chunk; normalization flag 32 scales
            ' the rank below 1. Files with tier 0 are skipped and get r = 0 through the LEFT JOIN
            ' below.
            sql.AppendLine($", fine AS (SELECT c.file_id, max(ts_rank_cd(c.tsv, {kOr}, 32)) AS r FROM top t JOIN core m ON m.file_id = t.id")
            sql.AppendLine("    JOIN file_chunks c ON c.file_id = m.file_id AND c.chunk_no = m.chunk_no CROSS JOIN q WHERE t.tier > 0 GROUP BY c.file_id)")
            sql.AppendLine("SELECT f.id, f.path, f.name, f.folder, f.extension, f.size, f.modified, f.status, f.ocr_used,")
            ' Capping the fraction at 0.99 stops a file from overtaking the next tier: tier 5 with
            ' r 0.7 gives 5.7, which still ranks below any tier-6 file.
            sql.AppendLine("  t.name_hits, (t.tier + least(COALESCE(fi.r, 0), 0.99))::double precision AS content_rank,")
            sql.AppendLine("  f.latitude, f.longitude, f.taken_at, f.place_name, t.distance")
            sql.AppendLine("FROM top t JOIN files f ON f.id = t.id LEFT JOIN fine fi ON fi.file_id = t.id")
            ' name_hits first, within it by content_rank (tier integer + ts_rank_cd fraction),
            ' within equal content_rank newest first
            sql.AppendLine("ORDER BY t.name_hits DESC, content_rank DESC, COALESCE(f.taken_at, f.modified) DESC")
        Else
            ' Returns the same 16 columns in the same order as the term branch, because the reader
            ' below maps them by ordinal.
            sql.AppendLine("SELECT f.id, f.path, f.name, f.folder, f.extension, f.size, f.modified, f.status, f.ocr_used,")
            sql.AppendLine("  0 AS name_hits, 0::double precision AS content_rank,")
            sql.AppendLine($"  f.latitude, f.longitude, f.taken_at, f.place_name, {distance} AS distance")
            sql.AppendLine("FROM files f")
            If filters.Count > 0 Then sql.AppendLine("WHERE " & String.Join(" AND ", filters))
        End If
        ' The term branch already ends with its own ORDER BY, so only the filter-only branch gets
        ' one here, nearest first when a center is set.
        If terms.Count <= 0 Then
            If query.Center IsNot Nothing Then
                sql.AppendLine("ORDER BY distance, COALESCE(f.taken_at, f.modified) DESC")
            Else
                sql.AppendLine("ORDER BY COALESCE(f.taken_at, f.modified) DESC")
            End If
        End If
        ' In the term branch this repeats top's cap on the final join; in both branches the result
        ' never exceeds query.Limit rows.
        sql.AppendLine("LIMIT @limit")

        Dim words = New List(Of String)()
        ' The inner-word lookups run one after another before the main command exists, because an
        ' Npgsql connection runs one command at a time; this also keeps words(i) aligned with
        ' terms(i).
        Using conn = Await _db.DataSource.OpenConnectionAsync(ct)
            For Each term In terms
                words.Add(Await InnerWordsAsync(conn, term, ct))
            Next
            Using cmd = New NpgsqlCommand(sql.ToString(), conn)
                For i = 0 To terms.Count - 1
                    ' Every term gets all four parameters, even an empty @w, because the SQL
                    ' references w, t, g and n for each index.
                    cmd.Parameters.AddWithValue($"w{i}", words(i))
                    cmd.Parameters.AddWithValue($"t{i}", terms(i).ToTsQueryText())
                    cmd.Parameters.AddWithValue($"g{i}", terms(i).ToGeoTsQueryText())
                    cmd.Parameters.AddWithValue($"n{i}", "%" & QueryParser.EscapeLike(terms(i).Text) & "%")
                Next
                If query.Center IsNot Nothing Then
                    ' The radius is clamped to at least 0.1 km. One degree of latitude is about
                    ' 111.32 km, and a degree of longitude shrinks with cos(latitude), clamped at
                    ' 0.01 so the division stays finite near the poles. For example, 10 km at
                    ' latitude 48 gives a box of about ±0.090° latitude and ±0.134° longitude.
                    Dim km = Math.Max(0.1, query.RadiusKm)
                    Dim latDeg = km / 111.32
                    Dim lonDeg = km / (111.32 * Math.Max(0.01, Math.Cos(query.Center.Latitude * Math.PI / 180)))
                    cmd.Parameters.AddWithValue("clat", query.Center.Latitude)
                    cmd.Parameters.AddWithValue("clon", query.Center.Longitude)
                    cmd.Parameters.AddWithValue("radius", km)
                    cmd.Parameters.AddWithValue("latmin", query.Center.Latitude - latDeg)
                    cmd.Parameters.AddWithValue("latmax", query.Center.Latitude + latDeg)
                    cmd.Parameters.AddWithValue("lonmin", query.Center.Longitude - lonDeg)
                    cmd.Parameters.AddWithValue("lonmax", query.Center.Longitude + lonDeg)
                End If
                If query.DateFrom IsNot Nothing Then
                    ' Only the day part counts; the start of that day is converted to UTC for the
                    ' timestamptz comparison.
                    cmd.Parameters.Add(New NpgsqlParameter("dfrom", NpgsqlDbType.TimestampTz) With {.Value = query.DateFrom.Value.Date.ToUniversalTime()})
                End If
                If query.DateTo IsNot Nothing Then
                    ' Adding one day turns the bound into the midnight after DateTo, so the <
                    ' filter includes the whole DateTo day.
                    cmd.Parameters.Add(New NpgsqlParameter("dto", NpgsqlDbType.TimestampTz) With {.Value = query.DateTo.Value.Date.AddDays(1).ToUniversalTime()})
                End If
                cmd.Parameters.AddWithValue("limit", query.Limit)
                Using reader = Await cmd.ExecuteReaderAsync(ct)
                    While Await reader.ReadAsync(ct)
                        ' Timestamps are converted to local time, and the nullable geo,
                        ' capture-time, place and distance columns map to Nothing. NameHits and
                        ' ContentRank go through Convert so that any numeric SQL type is accepted.
                        hits.Add(New SearchHit With {
                            .Id = reader.GetInt64(0),
                            .Path = reader.GetString(1),
                            .Name = reader.GetString(2),
                            .Folder = reader.GetString(3),
                            .Extension = reader.GetString(4),
                            .Size = reader.GetInt64(5),
                            .Modified = reader.GetDateTime(6).ToLocalTime(),
                            .Status = CType(reader.GetInt16(7), IndexStatus),
                            .OcrUsed = reader.GetBoolean(8),
                            .NameHits = Convert.ToInt32(reader.GetValue(9)),
                            .ContentRank = Convert.ToDouble(reader.GetValue(10)),
                            .Latitude = If(reader.IsDBNull(11), CType(Nothing, Double?), reader.GetDouble(11)),
                            .Longitude = If(reader.IsDBNull(12), CType(Nothing, Double?), reader.GetDouble(12)),
                            .TakenAt = If(reader.IsDBNull(13), CType(Nothing, Date?), reader.GetDateTime(13).ToLocalTime()),
                            .PlaceName = If(reader.IsDBNull(14), Nothing, reader.GetString(14)),
                            .DistanceKm = If(reader.IsDBNull(15), CType(Nothing, Double?), reader.GetDouble(15))
                        })
                    End While
                End Using
            End Using
        End Using
        Return hits
    End Function

    ' Words from the word list that contain a single search token inside them but do not
    ' start with it, shortest first, quoted as lexemes and joined with |
    Private Shared Async Function InnerWordsAsync(conn As NpgsqlConnection, term As SearchTerm, ct As Threading.CancellationToken) As Task(Of String)
        ' Returns "" for phrases, multi-token terms and tokens shorter than 4 characters; only a
        ' single token of length 4 or more triggers the word-list lookup.
        If term.IsPhrase OrElse term.Tokens.Count <> 1 OrElse term.Tokens(0).Length < 4 Then Return ""
        Dim words = New List(Of String)()
        Using cmd = New NpgsqlCommand(
            "SELECT word FROM words WHERE word LIKE @inner AND word NOT LIKE @prefix ORDER BY length(word), word LIMIT @n", conn)
            ' For example, the token "haus" gives the patterns "%haus%" and "haus%", so "rathaus"
            ' is returned and "hausboot" is not.
            Dim [like] = QueryParser.EscapeLike(term.Tokens(0))
            cmd.Parameters.AddWithValue("inner", "%" & [like] & "%")
            cmd.Parameters.AddWithValue("prefix", [like] & "%")
            cmd.Parameters.AddWithValue("n", MaxInnerWords)
            Using reader = Await cmd.ExecuteReaderAsync(ct)
                While Await reader.ReadAsync(ct)
                    ' QuoteLexeme turns each word into one tsquery operand, and " | " below joins
                    ' them into an OR that the main query uses as @w in the term's content filter.
                    words.Add(QueryParser.QuoteLexeme(reader.GetString(0)))
                End While
            End Using
        End Using
        ' When no words match, the result is "".
        Return String.Join(" | ", words)
    End Function

    ' Cap for the inner word list
    Public Const MaxInnerWords As Integer = 300
End Class
