' Wraps one pooled PostgreSQL data source built from the configuration and brings the database
' schema up to date from an ordered list of migration scripts. EnsureSchemaAsync takes a
' session-level advisory lock, so concurrent callers wait for each other. It then reads the
' highest recorded schema version and applies each later script together with its version row in
' its own transaction. The instance owns the data source, and Dispose releases it.
Imports Npgsql

''' <summary>Verbindung zur PostgreSQL-Datenbank und Schemaverwaltung.</summary>
Public Class Database
    Implements IDisposable

    ''' <summary>
    ''' Single data source created in the constructor and shared by every caller that needs a
    ''' connection; it is disposed together with this object, so connections must not be opened from
    ''' it after Dispose.
    ''' </summary>
    Public ReadOnly Property DataSource As NpgsqlDataSource

    Public Sub New(cfg As DatabaseConfig)
        ' Timeout (connecting) and CommandTimeout (per command) are in seconds, so a migration
        ' script that runs longer than two minutes fails and its transaction is rolled back.
        Dim csb As New NpgsqlConnectionStringBuilder With {
            .Host = cfg.Host, .Port = cfg.Port, .Database = cfg.Database,
            .Username = cfg.Username, .Password = cfg.Password,
            .ApplicationName = "WelvoVio", .Timeout = 10, .CommandTimeout = 120
        }
        DataSource = NpgsqlDataSource.Create(csb.ConnectionString)
    End Sub

    '' Neue Migrationen werden unten angehaengt; eine einmal ausgelieferte Migration wird nie veraendert
    '' (REQ-DAT-004). Reihenfolge = Versionsnummer.
    Private Shared ReadOnly Migrations As String() = {
        "-- 1: Grundschema
        CREATE EXTENSION IF NOT EXISTS pg_trgm;

        CREATE TABLE files (
            id          bigserial PRIMARY KEY,
            path        text        NOT NULL,
            path_key    text        NOT NULL UNIQUE,
            folder      text        NOT NULL,
            name        text        NOT NULL,
            extension   text        NOT NULL,
            size        bigint      NOT NULL,
            modified    timestamptz NOT NULL,
            indexed_at  timestamptz NOT NULL DEFAULT now(),
            status      smallint    NOT NULL DEFAULT 0,
            ocr_used    boolean     NOT NULL DEFAULT false,
            error       text
        );
        CREATE INDEX ix_files_pathkey ON files USING spgist (path_key);
        CREATE INDEX ix_files_name_trgm ON files USING gin (name gin_trgm_ops);

        CREATE TABLE file_chunks (
            file_id   bigint  NOT NULL REFERENCES files(id) ON DELETE CASCADE,
            chunk_no  int     NOT NULL,
            content   text    NOT NULL,
            tsv       tsvector NOT NULL,
            PRIMARY KEY (file_id, chunk_no)
        );
        CREATE INDEX ix_chunks_tsv ON file_chunks USING gin (tsv);

        CREATE TABLE indexer_status (
            id           int PRIMARY KEY DEFAULT 1 CHECK (id = 1),
            state        text,
            queue_length int NOT NULL DEFAULT 0,
            last_file    text,
            last_error   text,
            updated_at   timestamptz NOT NULL DEFAULT now(),
            version      text
        );
        INSERT INTO indexer_status (id, state) VALUES (1, 'neu');",
        "-- 2: Ortssuche (REQ-FUN-040 bis -044)
        CREATE TABLE geo_meta (
            id           int PRIMARY KEY DEFAULT 1 CHECK (id = 1),
            data_version text NOT NULL
        );
        CREATE TABLE geo_places (
            id           int PRIMARY KEY,
            name         text NOT NULL,
            lat          double precision NOT NULL,
            lon          double precision NOT NULL,
            country_code text NOT NULL,
            admin1_code  text NOT NULL,
            population   bigint NOT NULL,
            names        text NOT NULL,
            tsv          tsvector GENERATED ALWAYS AS (to_tsvector('simple', names)) STORED
        );
        CREATE INDEX ix_geo_places_tsv ON geo_places USING gin (tsv);
        CREATE TABLE geo_regions (
            code   text PRIMARY KEY,
            name   text NOT NULL,
            names  text NOT NULL,
            tsv    tsvector GENERATED ALWAYS AS (to_tsvector('simple', names)) STORED
        );
        CREATE INDEX ix_geo_regions_tsv ON geo_regions USING gin (tsv);

        ALTER TABLE files
            ADD COLUMN latitude    double precision,
            ADD COLUMN longitude   double precision,
            ADD COLUMN taken_at    timestamptz,
            ADD COLUMN place_id    int,
            ADD COLUMN geo_country text,
            ADD COLUMN geo_admin1  text,
            ADD COLUMN place_name  text;
        CREATE INDEX ix_files_latitude ON files (latitude) WHERE latitude IS NOT NULL;
        CREATE INDEX ix_files_place ON files (place_id) WHERE place_id IS NOT NULL;
        CREATE INDEX ix_files_geo_country ON files (geo_country) WHERE geo_country IS NOT NULL;
        CREATE INDEX ix_files_geo_admin1 ON files (geo_admin1) WHERE geo_admin1 IS NOT NULL;
        CREATE INDEX ix_files_date ON files ((COALESCE(taken_at, modified)));

        -- Bereits indexierte Fotos/Videos beim naechsten Abgleich erneut verarbeiten (Metadaten nachtragen)
        UPDATE files SET modified = 'epoch'
        WHERE extension IN ('.jpg','.jpeg','.heic','.heif','.tif','.tiff','.png','.dng','.webp','.cr2','.cr3','.nef','.arw','.orf','.rw2',
                            '.mp4','.mov','.m4v','.3gp');
        -- Dateien mit Lesefehler nach Korrekturen erneut versuchen (u. a. ERR-0018)
        UPDATE files SET modified = 'epoch' WHERE status = 2;",
        "-- 3: Live-Fortschritt und Ordnerzustand (REQ-UI-005)
        ALTER TABLE indexer_status
            ADD COLUMN progress_done  bigint NOT NULL DEFAULT 0,
            ADD COLUMN progress_total bigint NOT NULL DEFAULT 0,
            ADD COLUMN active_workers int    NOT NULL DEFAULT 0,
            ADD COLUMN scan_folder    text,
            ADD COLUMN scan_files     bigint NOT NULL DEFAULT 0,
            ADD COLUMN batch_started  timestamptz,
            ADD COLUMN roots          text;",
        "-- 4: Woerterverzeichnis fuer die Suche in der Wortmitte (REQ-FUN-015)
        CREATE TABLE words (word text PRIMARY KEY);
        CREATE INDEX ix_words_trgm ON words USING gin (word gin_trgm_ops);
        -- Bestand wird vom Dienst im Hintergrund nachgetragen: Dateien mit id <= target_id
        CREATE TABLE word_scan (
            id        int PRIMARY KEY DEFAULT 1 CHECK (id = 1),
            last_id   bigint NOT NULL DEFAULT 0,
            target_id bigint NOT NULL
        );
        INSERT INTO word_scan (id, target_id) SELECT 1, COALESCE(max(id), 0) FROM files;",
        "-- 5: OpenDocument wird jetzt ohne Windows-Filter gelesen (REQ-FUN-048): vorhandene Dateien neu einlesen
        UPDATE files SET modified = 'epoch'
        WHERE extension IN ('.odt','.ott','.odm','.sxw','.stw','.fodt', '.ods','.ots','.sxc','.stc','.fods',
                            '.odp','.otp','.sxi','.sti','.fodp', '.odg','.otg','.sxd','.std','.fodg');",
        "-- 6: Daten entfernter Ordner vollstaendig loeschen (REQ-FUN-049): Woerter, die nach dem Loeschen zu pruefen sind
        CREATE TABLE word_check (word text PRIMARY KEY);
        -- Dateien, die 0.9.5 nur wegen ihrer Endung fuer OpenDocument hielt (ERR-0036), neu einlesen
        UPDATE files SET modified = 'epoch'
        WHERE status = 2 AND extension IN ('.odt','.ott','.odm','.sxw','.stw','.ods','.ots','.sxc','.stc',
                                           '.odp','.otp','.sxi','.sti','.odg','.otg','.sxd','.std');"
    }

    ''' <summary>
    ''' The version is the number of scripts, so version N means script index N-1 has run; with six
    ''' scripts the current schema version is 6.
    ''' </summary>
    Public Shared ReadOnly Property SchemaVersion As Integer
        Get
            Return Migrations.Length
        End Get
    End Property

    ''' <summary>Fuehrt noch nicht angewendete Schema-Migrationen aus (idempotent, REQ-DAT-004).</summary>
    Public Async Function EnsureSchemaAsync(Optional ct As Threading.CancellationToken = Nothing) As Task
        ' The same connection is held for the whole method because advisory locks belong to the
        ' session, and the unlock below must run on the session that took the lock.
        Using con As NpgsqlConnection = Await DataSource.OpenConnectionAsync(ct)
            ' pg_advisory_lock blocks until any other session holding the same key releases it, so
            ' two processes starting at once cannot both apply the same migration.
            Using cmd As New NpgsqlCommand("SELECT pg_advisory_lock(4711)", con)
                Await cmd.ExecuteNonQueryAsync(ct)
            End Using
            Try
                ' The version table is created outside the migration list so it exists before the
                ' first script runs; on an existing database this does nothing.
                Using cmd As New NpgsqlCommand("CREATE TABLE IF NOT EXISTS schema_version (version int NOT NULL)", con)
                    Await cmd.ExecuteNonQueryAsync(ct)
                End Using
                Dim current As Integer
                ' COALESCE turns the empty table of a fresh database into 0, so every script runs;
                ' MAX means earlier version rows never need to be removed.
                Using cmd As New NpgsqlCommand("SELECT COALESCE(MAX(version), 0) FROM schema_version", con)
                    current = CInt(Await cmd.ExecuteScalarAsync(ct))
                End Using
                ' Example: with version 4 recorded and six scripts, v runs 5 and 6 and executes
                ' the scripts at indices 4 and 5. If the recorded version is equal to or above the
                ' script count, the loop body never runs.
                For v As Integer = current + 1 To Migrations.Length
                    ' Each script and its version row share one transaction, so a failing script
                    ' leaves neither behind. The Using disposes the uncommitted transaction, the
                    ' exception propagates, later scripts are skipped, and the next call retries
                    ' from the same version.
                    Using tx As NpgsqlTransaction = Await con.BeginTransactionAsync(ct)
                        ' The whole script, with several statements, is sent as one command text
                        ' inside the transaction.
                        Using cmd As New NpgsqlCommand(Migrations(v - 1), con, tx)
                            Await cmd.ExecuteNonQueryAsync(ct)
                        End Using
                        Using cmd As New NpgsqlCommand("INSERT INTO schema_version (version) VALUES (@v)", con, tx)
                            cmd.Parameters.AddWithValue("v", v)
                            Await cmd.ExecuteNonQueryAsync(ct)
                        End Using
                        ' Commit happens only after both the script and its version row succeeded,
                        ' which keeps schema_version in step with the applied DDL.
                        Await tx.CommitAsync(ct)
                    End Using
                Next
            Finally
                ' Runs even after a failed or cancelled migration. It is called synchronously and
                ' without the token, so an already cancelled token cannot stop the lock from being
                ' released.
                Using cmd As New NpgsqlCommand("SELECT pg_advisory_unlock(4711)", con)
                    cmd.ExecuteNonQuery()
                End Using
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Disposing the data source closes its pooled connections; the Database instance cannot be
    ''' used afterwards.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DataSource.Dispose()
    End Sub

End Class
