' Keeps place and region lookup data in PostgreSQL and searches it, using connections from the
' shared Database's DataSource. A single geo_meta row with id 1 holds a version string.
' ImportIfNeededAsync reads it through GetDataVersionAsync and, only when it differs, replaces
' both tables by truncating and binary COPY, then stores the new version, all in one transaction.
' FindPlacesAsync runs full-text phrase searches over those tables and builds display names with
' GeoDataFiles.BuildDisplayName. Each method opens and disposes its own connection.
Imports Npgsql
Imports NpgsqlTypes

Public Class GeoRepository

    ''' <summary>
    ''' Only its DataSource is used, as a source of connections that each method opens and disposes
    ''' itself.
    ''' </summary>
    Private ReadOnly _db As Database

    Public Sub New(db As Database)
        _db = db
    End Sub

    Public Async Function GetDataVersionAsync(
                                             Optional ct As Threading.CancellationToken = Nothing) As Task(Of String)
        Using conn = Await _db.DataSource.OpenConnectionAsync(ct)
            Using cmd = New NpgsqlCommand("SELECT data_version FROM geo_meta WHERE id = 1", conn)
                Dim result = Await cmd.ExecuteScalarAsync(ct)
                ' ExecuteScalarAsync gives Nothing when no id 1 row exists and DBNull when
                ' data_version is NULL; neither is a String, so both come back as Nothing.
                Return If(TypeOf result Is String, CStr(result), Nothing)
            End Using
        End Using
    End Function

    ''' <summary>Compares stored version, truncates and bulk-imports if different. Returns true when data was (re-)imported.</summary>
    Public Async Function ImportIfNeededAsync(
                                             places As IEnumerable(Of GeoPlace),
                                             regions As IEnumerable(Of GeoRegion),
                                             version As String,
                                             Optional ct As Threading.CancellationToken = Nothing) As Task(Of Boolean)

        Dim current = Await GetDataVersionAsync(ct)
        ' A matching version returns False before any write connection is opened, so calling this
        ' repeatedly costs one small query.
        If current = version Then Return False

        Using conn = Await _db.DataSource.OpenConnectionAsync(ct)
            ' The truncate, both COPYs and the version upsert share this connection and
            ' transaction; if any step throws before CommitAsync, disposing the transaction rolls
            ' it back, so the old rows and old version stay together.
            Using tx = Await conn.BeginTransactionAsync(ct)

                ' Truncate both tables
                Using truncCmd = New NpgsqlCommand("TRUNCATE geo_places, geo_regions", conn, tx)
                    ' Both tables are emptied first so the COPY streams start from empty tables.
                    Await truncCmd.ExecuteNonQueryAsync(ct)
                End Using

                ' Bulk-import places
                Using placesImporter = Await conn.BeginBinaryImportAsync(
                    "COPY geo_places (id, name, lat, lon, country_code, admin1_code, population, names) FROM STDIN (FORMAT BINARY)", ct)
                    ' places is enumerated exactly once, row by row; the WriteAsync calls must
                    ' follow the COPY column list in order and type, or the server rejects the
                    ' binary row.
                    For Each p In places
                        Await placesImporter.StartRowAsync(ct)
                        Await placesImporter.WriteAsync(p.Id, NpgsqlDbType.Integer, ct)
                        Await placesImporter.WriteAsync(p.Name, NpgsqlDbType.Text, ct)
                        Await placesImporter.WriteAsync(p.Latitude, NpgsqlDbType.Double, ct)
                        Await placesImporter.WriteAsync(p.Longitude, NpgsqlDbType.Double, ct)
                        Await placesImporter.WriteAsync(p.CountryCode, NpgsqlDbType.Text, ct)
                        Await placesImporter.WriteAsync(p.Admin1Code, NpgsqlDbType.Text, ct)
                        Await placesImporter.WriteAsync(p.Population, NpgsqlDbType.Bigint, ct)
                        Await placesImporter.WriteAsync(p.Names, NpgsqlDbType.Text, ct)
                    Next
                    ' Without CompleteAsync, disposing the importer cancels the COPY and none of
                    ' the place rows are kept.
                    Await placesImporter.CompleteAsync(ct)
                End Using

                ' Bulk-import regions
                Using regionsImporter = Await conn.BeginBinaryImportAsync(
                    "COPY geo_regions (code, name, names) FROM STDIN (FORMAT BINARY)", ct)
                    ' Same pattern as the places import: one row per region, with writes matching
                    ' the code, name, names column order.
                    For Each r In regions
                        Await regionsImporter.StartRowAsync(ct)
                        Await regionsImporter.WriteAsync(r.Code, NpgsqlDbType.Text, ct)
                        Await regionsImporter.WriteAsync(r.Name, NpgsqlDbType.Text, ct)
                        Await regionsImporter.WriteAsync(r.Names, NpgsqlDbType.Text, ct)
                    Next
                    Await regionsImporter.CompleteAsync(ct)
                End Using

                ' Store current version
                Using metaCmd = New NpgsqlCommand(
                    "INSERT INTO geo_meta (id, data_version) VALUES (1, @v) ON CONFLICT (id) DO UPDATE SET data_version = EXCLUDED.data_version",
                    conn, tx)
                    ' The upsert on id 1 creates the row on the first import and overwrites it
                    ' later, keeping the single row that GetDataVersionAsync reads.
                    metaCmd.Parameters.AddWithValue("v", version)
                    Await metaCmd.ExecuteNonQueryAsync(ct)
                End Using

                ' Commit makes the new rows and the new version visible together; True is returned
                ' only after it succeeds.
                Await tx.CommitAsync(ct)
            End Using
        End Using
        Return True
    End Function

    ''' <summary>Full-text search for places. Splits input on comma; the first segment is the place name, any further segments form a region or country hint (e.g. "Dubai, AE").</summary>
    Public Async Function FindPlacesAsync(
                                         input As String,
                                         Optional limit As Integer = 8,
                                         Optional ct As Threading.CancellationToken = Nothing) As Task(Of List(Of GeoMatch))

        Dim results As New List(Of GeoMatch)

        ' Null or blank input returns an empty list without touching the database.
        If String.IsNullOrWhiteSpace(input) Then Return results

        ' Empty segments are dropped, e.g. "Dubai, , AE" becomes ["Dubai", "AE"] and " , " becomes
        ' no parts.
        Dim parts = input.Split(","c).Select(Function(p) p.Trim()).Where(Function(p) p.Length > 0).ToList()
        If parts.Count = 0 Then Return results

        ' First comma-segment is the place name; the remaining segments, joined by
        ' spaces, must match the place's admin region or its country.
        Dim q2 = If(parts.Count > 1, String.Join(" ", parts.Skip(1)), Nothing)

        ' The 'simple' configuration does no stemming, and the phrase query needs the words in
        ' order. For "Dubai, AE" the place must match "Dubai" and either its admin region or its
        ' country row must match "AE". A place with no joined region row can still pass through
        ' its country. Exact case-insensitive name matches sort first, then higher population.
        Dim sql = "SELECT p.id, p.name, p.lat, p.lon, p.country_code, p.admin1_code, p.population, r.name, c.name
             FROM geo_places p
             LEFT JOIN geo_regions r ON r.code = p.admin1_code
             LEFT JOIN geo_regions c ON c.code = p.country_code
             WHERE p.tsv @@ phraseto_tsquery('simple', @q)" &
            If(q2 Is Nothing,
               "",
               " AND (r.tsv @@ phraseto_tsquery('simple', @q2) OR c.tsv @@ phraseto_tsquery('simple', @q2))") &
            " ORDER BY (lower(p.name) = lower(@q)) DESC, p.population DESC LIMIT @limit"

        Using conn = Await _db.DataSource.OpenConnectionAsync(ct)
            Using cmd = New NpgsqlCommand(sql, conn)
                cmd.Parameters.AddWithValue("q", parts(0))
                If q2 IsNot Nothing Then cmd.Parameters.AddWithValue("q2", q2)
                cmd.Parameters.AddWithValue("limit", limit)

                Using reader = Await cmd.ExecuteReaderAsync(ct)
                    While Await reader.ReadAsync(ct)
                        ' Ordinals follow the SELECT column order; 7 and 8 are the joined region
                        ' and country names.
                        Dim p As New GeoPlace With {
                            .Id = reader.GetInt32(0),
                            .Name = reader.GetString(1),
                            .Latitude = reader.GetDouble(2),
                            .Longitude = reader.GetDouble(3),
                            .CountryCode = reader.GetString(4),
                            .Admin1Code = reader.GetString(5),
                            .Population = reader.GetInt64(6)
                        }
                        ' The LEFT JOINs give NULL names when no region row has the place's code,
                        ' so these can be Nothing when passed on to BuildDisplayName.
                        Dim region = If(reader.IsDBNull(7), Nothing, reader.GetString(7))
                        Dim country = If(reader.IsDBNull(8), Nothing, reader.GetString(8))
                        results.Add(New GeoMatch With {
                            .Place = p,
                            .DisplayName = GeoDataFiles.BuildDisplayName(p.Name, region, country)
                        })
                    End While
                End Using
            End Using
        End Using

        ' Results keep the SQL ordering and hold at most limit entries.
        Return results
    End Function

End Class
