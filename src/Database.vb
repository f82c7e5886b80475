' Stores an amateur-radio contact log in a single SQLite file next to the executable, and keeps a
' callbook of known stations there too. QSO rows can be grouped under a Kegiatan row through
' KegiatanId, and 0 or NULL means the QSO is unassigned. InitializeDatabase must run before any
' other member, because it creates the file, the three tables and the columns added later by ALTER
' TABLE. Every other member opens its own short-lived connection to DbPath and closes it when
' done, so no connection or transaction is shared between calls. Callsign and grid values are
' normalised with Trim and ToUpper, and grids go through RapikanGrid.
Imports System.Data.SQLite
Imports System.IO

Module Database
    ''' <summary>
    ''' The path is computed again on each read from the folder of the running Windows Forms
    ''' executable, so the log moves with the program's install folder.
    ''' </summary>
    Public ReadOnly Property DbPath As String
        Get
            Return Path.Combine(Application.StartupPath, "qsolog.db")
        End Get
    End Property

    Public Sub InitializeDatabase()
        ' CreateFile makes an empty database file; the tables below are created on the same run
        ' because CREATE TABLE IF NOT EXISTS runs every time.
        If Not File.Exists(DbPath) Then
            SQLiteConnection.CreateFile(DbPath)
        End If

        ' Opening the connection does not change the schema of a database that already exists,
        ' because every statement that follows is idempotent: IF NOT EXISTS for tables and a
        ' guarded ALTER TABLE for columns.
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()

            ' Tabel QSO
            Dim sqlQso As String = "CREATE TABLE IF NOT EXISTS QSO (" &
                "Id INTEGER PRIMARY KEY AUTOINCREMENT," &
                "Callsign TEXT NOT NULL," &
                "Band TEXT," &
                "Freq TEXT," &
                "Mode TEXT," &
                "TanggalUTC TEXT," &
                "WaktuUTC TEXT," &
                "RSTSent TEXT," &
                "RSTRcvd TEXT," &
                "Nama TEXT," &
                "Provinsi TEXT," &
                "Catatan TEXT" &
                ")"
            ' QSO is created without KegiatanId, Kota and Grid, and those columns come only from
            ' the migration calls below, so both new and old files end up with the same columns.
            Using cmd As New SQLiteCommand(sqlQso, conn)
                cmd.ExecuteNonQuery()
            End Using

            ' Tabel Callbook
            Dim sqlCb As String = "CREATE TABLE IF NOT EXISTS Callbook (" &
                "Callsign TEXT PRIMARY KEY," &
                "Nama TEXT," &
                "Provinsi TEXT," &
                "Catatan TEXT" &
                ")"
            Using cmdCb As New SQLiteCommand(sqlCb, conn)
                cmdCb.ExecuteNonQuery()
            End Using

            ' Tabel Kegiatan
            Dim sqlKegiatan As String = "CREATE TABLE IF NOT EXISTS Kegiatan (" &
                "Id INTEGER PRIMARY KEY AUTOINCREMENT," &
                "NamaKegiatan TEXT NOT NULL," &
                "CallsignStasiun TEXT," &
                "CallsignOperator TEXT," &
                "GridLocator TEXT," &
                "TanggalDibuat TEXT" &
                ")"
            Using cmdKeg As New SQLiteCommand(sqlKegiatan, conn)
                cmdKeg.ExecuteNonQuery()
            End Using

            ' Migrasi: tambah kolom KegiatanId jika belum ada
            CobaTambahKolom(conn, "QSO", "KegiatanId", "INTEGER DEFAULT 0")

            ' Migrasi: tambah kolom Kota pada QSO dan Callbook
            CobaTambahKolom(conn, "QSO", "Kota", "TEXT")
            ' Callbook gets the same Kota and Grid columns as QSO, so the callbook lookup can fill
            ' these fields on a new QSO.
            CobaTambahKolom(conn, "Callbook", "Kota", "TEXT")

            ' Migrasi: tambah kolom Grid pada QSO dan Callbook
            CobaTambahKolom(conn, "QSO", "Grid", "TEXT")
            ' All later queries select Kota and Grid by name, so they fail on a file where these
            ' ALTER statements have not run.
            CobaTambahKolom(conn, "Callbook", "Grid", "TEXT")

        End Using
    End Sub

    ''' <summary>
    ''' Runs ALTER TABLE ADD COLUMN and ignores any exception. Adding a column that already exists
    ''' fails, so repeated startups end up as no-ops, but other failures are hidden as well. The
    ''' table, column and type strings are placed into the SQL text as given.
    ''' </summary>
    Private Sub CobaTambahKolom(conn As SQLiteConnection, tabel As String, kolom As String, tipe As String)
        Try
            Using cmd As New SQLiteCommand("ALTER TABLE " & tabel & " ADD COLUMN " & kolom & " " & tipe, conn)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' kolom sudah ada, abaikan
        End Try
    End Sub

    ' Overload lama (tanpa kota) agar kode lama tetap jalan
    Public Sub TambahQSO(callsign As String, band As String, freq As String, mode As String,
                         tanggalUtc As String, waktuUtc As String, rstSent As String,
                         rstRcvd As String, nama As String, provinsi As String, catatan As String)
        ' Passes KegiatanId 0, so the row counts as unassigned until InsertKegiatan (for the first
        ' Kegiatan) or PindahkanQsoTanpaKegiatan moves it. Kota and Grid are stored as empty
        ' strings.
        TambahQSO(0, callsign, band, freq, mode, tanggalUtc, waktuUtc, rstSent, rstRcvd, nama, provinsi, catatan, "", "")
    End Sub

    ''' <summary>
    ''' The callsign is stored exactly as passed. CekDuplikatQSO, HitungRiwayatCallsign and
    ''' AmbilRiwayatCallsign compare against the trimmed upper-case form, so callers must pass it
    ''' already normalised for those lookups to match.
    ''' </summary>
    Public Sub TambahQSO(kegiatanId As Integer, callsign As String, band As String, freq As String, mode As String,
                         tanggalUtc As String, waktuUtc As String, rstSent As String,
                         rstRcvd As String, nama As String, provinsi As String, catatan As String, Optional kota As String = "", Optional grid As String = "")

        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            ' The parameters are named, so the order of the AddWithValue calls below does not have
            ' to follow the column order here.
            Dim sql As String = "INSERT INTO QSO (KegiatanId, Callsign, Band, Freq, Mode, TanggalUTC, WaktuUTC, RSTSent, RSTRcvd, Nama, Kota, Provinsi, Grid, Catatan) VALUES (@KegiatanId, @Callsign, @Band, @Freq, @Mode, @TanggalUTC, @WaktuUTC, @RSTSent, @RSTRcvd, @Nama, @Kota, @Provinsi, @Grid, @Catatan)"
            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@KegiatanId", kegiatanId)
                cmd.Parameters.AddWithValue("@Callsign", callsign)
                cmd.Parameters.AddWithValue("@Band", band)
                cmd.Parameters.AddWithValue("@Freq", freq)
                cmd.Parameters.AddWithValue("@Mode", mode)
                cmd.Parameters.AddWithValue("@TanggalUTC", tanggalUtc)
                cmd.Parameters.AddWithValue("@WaktuUTC", waktuUtc)
                cmd.Parameters.AddWithValue("@RSTSent", rstSent)
                cmd.Parameters.AddWithValue("@RSTRcvd", rstRcvd)
                cmd.Parameters.AddWithValue("@Nama", nama)
                ' Grid is only trimmed and upper-cased here, not checked with RapikanGrid, so a
                ' malformed grid is stored as typed. Nothing becomes an empty string rather than
                ' NULL.
                cmd.Parameters.AddWithValue("@Grid", If(grid, "").Trim().ToUpper())
                cmd.Parameters.AddWithValue("@Kota", If(kota, ""))
                cmd.Parameters.AddWithValue("@Provinsi", provinsi)
                cmd.Parameters.AddWithValue("@Catatan", catatan)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Pindahkan semua QSO tanpa kegiatan ke kegiatan tertentu
    Public Sub PindahkanQsoTanpaKegiatan(kegiatanId As Integer)
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            ' Both 0 (the migration default and the legacy overload's value) and NULL count as
            ' unassigned, so rows from either source are moved.
            Using cmd As New SQLiteCommand("UPDATE QSO SET KegiatanId = @KegiatanId WHERE KegiatanId = 0 OR KegiatanId IS NULL", conn)
                cmd.Parameters.AddWithValue("@KegiatanId", kegiatanId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds the WHERE clause step by step, and each optional filter is added only when it has
    ''' text. A filter made only of spaces counts as absent. Band and Mode must match exactly, while
    ''' the callsign is a substring match.
    ''' </summary>
    Public Function AmbilSemuaQSO(kegiatanId As Integer, Optional filterCallsign As String = "", Optional filterBand As String = "", Optional filterMode As String = "") As DataTable
        Dim dt As New DataTable
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            Dim sql As String = "SELECT Id, Callsign, Band, Freq, Mode, TanggalUTC, WaktuUTC, RSTSent, RSTRcvd, Nama, Kota, Provinsi, Grid, Catatan FROM QSO WHERE KegiatanId = @KegiatanId"
            ' The same IsNullOrWhiteSpace test decides both the SQL fragment and its parameter
            ' below, so each placeholder always has a value bound to it.
            If Not String.IsNullOrWhiteSpace(filterCallsign) Then
                sql &= " AND Callsign LIKE @Filter"
            End If
            If Not String.IsNullOrWhiteSpace(filterBand) Then
                sql &= " AND Band = @FilterBand"
            End If
            If Not String.IsNullOrWhiteSpace(filterMode) Then
                sql &= " AND Mode = @FilterMode"
            End If
            ' Newest inserts come first, because Id is AUTOINCREMENT and only grows.
            sql &= " ORDER BY Id DESC"
            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@KegiatanId", kegiatanId)
                If Not String.IsNullOrWhiteSpace(filterCallsign) Then
                    ' Wraps the text in wildcards. For example, "YB" becomes "%YB%" and matches
                    ' "YB0ABC" and "JYB1". SQLite LIKE ignores case for ASCII letters, so "yb"
                    ' matches too.
                    cmd.Parameters.AddWithValue("@Filter", "%" & filterCallsign & "%")
                End If
                If Not String.IsNullOrWhiteSpace(filterBand) Then
                    cmd.Parameters.AddWithValue("@FilterBand", filterBand)
                End If
                If Not String.IsNullOrWhiteSpace(filterMode) Then
                    cmd.Parameters.AddWithValue("@FilterMode", filterMode)
                End If
                Using adapter As New SQLiteDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ' Cek duplikat: Callsign + Band + Mode + Tanggal dalam kegiatan aktif
    Public Function CekDuplikatQSO(kegiatanId As Integer, callsign As String, band As String, mode As String, tanggalUtc As String) As DataRow
        Dim dt As New DataTable
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            ' Duplicate means the same Kegiatan, callsign, band, mode and UTC date string, and the
            ' time is ignored. Band, mode and date are compared exactly as passed, with no
            ' trimming or case change.
            Dim sql As String = "SELECT Id, WaktuUTC FROM QSO WHERE KegiatanId = @KegiatanId AND Callsign = @Callsign AND Band = @Band AND Mode = @Mode AND TanggalUTC = @Tanggal LIMIT 1"
            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@KegiatanId", kegiatanId)
                cmd.Parameters.AddWithValue("@Callsign", callsign.Trim().ToUpper())
                cmd.Parameters.AddWithValue("@Band", band)
                cmd.Parameters.AddWithValue("@Mode", mode)
                cmd.Parameters.AddWithValue("@Tanggal", tanggalUtc)
                Using adapter As New SQLiteDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
        End Using
        ' Returns the Id and WaktuUTC of one matching row so the caller can show when the earlier
        ' contact happened. It returns Nothing when there is no match.
        If dt.Rows.Count > 0 Then Return dt.Rows(0)
        Return Nothing
    End Function

    ' Hitung total riwayat QSO untuk callsign tertentu (lintas semua kegiatan)
    Public Function HitungRiwayatCallsign(callsign As String) As Integer
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            ' Counts across every Kegiatan, unassigned rows included. A callsign of Nothing throws
            ' at Trim before the query runs.
            Using cmd As New SQLiteCommand("SELECT COUNT(*) FROM QSO WHERE Callsign = @Callsign", conn)
                cmd.Parameters.AddWithValue("@Callsign", callsign.Trim().ToUpper())
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ' Ambil N baris riwayat terbaru untuk callsign tertentu (lintas semua kegiatan)
    Public Function AmbilRiwayatCallsign(callsign As String, Optional maxBaris As Integer = 5) As DataTable
        Dim dt As New DataTable
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            ' LIMIT is bound as a parameter. maxBaris 0 returns no rows, and a negative value
            ' removes the limit in SQLite.
            Dim sql As String = "SELECT Band, Mode, TanggalUTC, WaktuUTC FROM QSO WHERE Callsign = @Callsign ORDER BY Id DESC LIMIT @Maks"
            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@Callsign", callsign.Trim().ToUpper())
                cmd.Parameters.AddWithValue("@Maks", maxBaris)
                Using adapter As New SQLiteDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Runs three separate COUNT queries on one connection and returns the results through ByRef
    ''' arguments.
    ''' </summary>
    Public Sub AmbilStatistik(kegiatanId As Integer, ByRef totalQso As Integer, ByRef callsignUnik As Integer, ByRef bandUnik As Integer)
        ' The outputs are zeroed first, so a caller that catches an exception from a later query
        ' sees 0 for the counts that were not reached.
        totalQso = 0
        callsignUnik = 0
        bandUnik = 0

        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()

            ' Total QSO
            Using cmd As New SQLiteCommand("SELECT COUNT(*) FROM QSO WHERE KegiatanId = @KegiatanId", conn)
                cmd.Parameters.AddWithValue("@KegiatanId", kegiatanId)
                totalQso = Convert.ToInt32(cmd.ExecuteScalar())
            End Using

            ' Callsign unik
            Using cmd As New SQLiteCommand("SELECT COUNT(DISTINCT Callsign) FROM QSO WHERE KegiatanId = @KegiatanId", conn)
                cmd.Parameters.AddWithValue("@KegiatanId", kegiatanId)
                callsignUnik = Convert.ToInt32(cmd.ExecuteScalar())
            End Using

            ' Band unik
            Using cmd As New SQLiteCommand("SELECT COUNT(DISTINCT Band) FROM QSO WHERE KegiatanId = @KegiatanId", conn)
                cmd.Parameters.AddWithValue("@KegiatanId", kegiatanId)
                ' COUNT(DISTINCT) skips NULL bands but counts an empty string as one band. With
                ' rows on "40m", "40m" and "2m", the count is 2.
                bandUnik = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Leaves KegiatanId alone, so editing never moves a QSO to another Kegiatan. As in TambahQSO,
    ''' the callsign is written as passed, while the grid is trimmed and upper-cased.
    ''' </summary>
    Public Sub UpdateQSO(id As Integer, callsign As String, band As String, freq As String, mode As String,
                          tanggalUtc As String, waktuUtc As String, rstSent As String,
                          rstRcvd As String, nama As String, provinsi As String, catatan As String,
                          Optional kota As String = "", Optional grid As String = "")

        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            ' Every editable column is overwritten. Kota and Grid become empty strings when the
            ' optional arguments are left out, so callers editing a row must pass the current
            ' values to keep them.
            Dim sql As String = "UPDATE QSO SET Callsign=@Callsign, Band=@Band, Freq=@Freq, Mode=@Mode, " &
                                    "TanggalUTC=@TanggalUTC, WaktuUTC=@WaktuUTC, RSTSent=@RSTSent, " &
                                    "RSTRcvd=@RSTRcvd, Nama=@Nama, Kota=@Kota, Provinsi=@Provinsi, Grid=@Grid, Catatan=@Catatan " &
                                    "WHERE Id=@Id"
            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@Callsign", callsign)
                cmd.Parameters.AddWithValue("@Band", band)
                cmd.Parameters.AddWithValue("@Freq", freq)
                cmd.Parameters.AddWithValue("@Mode", mode)
                cmd.Parameters.AddWithValue("@TanggalUTC", tanggalUtc)
                cmd.Parameters.AddWithValue("@WaktuUTC", waktuUtc)
                cmd.Parameters.AddWithValue("@RSTSent", rstSent)
                cmd.Parameters.AddWithValue("@RSTRcvd", rstRcvd)
                cmd.Parameters.AddWithValue("@Nama", nama)
                cmd.Parameters.AddWithValue("@Provinsi", provinsi)
                cmd.Parameters.AddWithValue("@Catatan", catatan)
                cmd.Parameters.AddWithValue("@Kota", If(kota, ""))
                cmd.Parameters.AddWithValue("@Grid", If(grid, "").Trim().ToUpper())
                cmd.Parameters.AddWithValue("@Id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Uses SELECT *, so the row carries every column, including KegiatanId and the migrated ones.
    ''' It returns Nothing when the Id does not exist.
    ''' </summary>
    Public Function AmbilSatuQSO(id As Integer) As DataRow
        Dim dt As New DataTable
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            Using cmd As New SQLiteCommand("SELECT * FROM QSO WHERE Id = @Id", conn)
                cmd.Parameters.AddWithValue("@Id", id)
                Using adapter As New SQLiteDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
        End Using
        If dt.Rows.Count > 0 Then Return dt.Rows(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Deleting an Id that does not exist changes nothing and raises no error.
    ''' </summary>
    Public Sub HapusQSO(id As Integer)
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            Using cmd As New SQLiteCommand("DELETE FROM QSO WHERE Id = @Id", conn)
                cmd.Parameters.AddWithValue("@Id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Passing 0 removes the unassigned QSOs written with the migration default, but rows with a
    ''' NULL KegiatanId are kept.
    ''' </summary>
    Public Sub HapusSemuaQSO(kegiatanId As Integer)
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            Using cmd As New SQLiteCommand("DELETE FROM QSO WHERE KegiatanId = @KegiatanId", conn)
                cmd.Parameters.AddWithValue("@KegiatanId", kegiatanId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' ── Kegiatan CRUD ───────────────────────────────────

    Public Function GetKegiatanList() As DataTable
        Dim dt As New DataTable
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            ' The correlated subquery gives each Kegiatan its QSO count in the same result, so a
            ' Kegiatan with no contacts shows 0 instead of being left out.
            Dim sql As String = "SELECT K.Id, K.NamaKegiatan, K.CallsignStasiun, K.CallsignOperator, K.GridLocator, K.TanggalDibuat, " &
                                "(SELECT COUNT(*) FROM QSO WHERE QSO.KegiatanId = K.Id) AS JumlahQso " &
                                "FROM Kegiatan K ORDER BY K.Id DESC"
            Using cmd As New SQLiteCommand(sql, conn)
                Using adapter As New SQLiteDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Returns the new row's Id. When the table was empty before this insert, it also adopts every
    ''' unassigned QSO, so a log built before any Kegiatan existed becomes the first Kegiatan. Every
    ''' string argument must be non-Nothing because each is trimmed.
    ''' </summary>
    Public Function InsertKegiatan(nama As String, callsignStasiun As String, callsignOperator As String, grid As String) As Long
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()

            ' Cek apakah ini kegiatan pertama (belum ada)
            Dim kegiatanPertama As Boolean
            ' The count is read before the INSERT. Checking afterwards would always find at least
            ' one row and never trigger the migration.
            Using cmdCek As New SQLiteCommand("SELECT COUNT(*) FROM Kegiatan", conn)
                kegiatanPertama = Convert.ToInt32(cmdCek.ExecuteScalar()) = 0
            End Using

            ' last_insert_rowid runs on the same connection right after the INSERT, so
            ' ExecuteScalar returns the Id of this row.
            Dim sql As String = "INSERT INTO Kegiatan (NamaKegiatan, CallsignStasiun, CallsignOperator, GridLocator, TanggalDibuat) " &
                                "VALUES (@Nama, @Cs, @Co, @Grid, @Tgl); SELECT last_insert_rowid();"
            Dim newId As Long
            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@Nama", nama.Trim())
                cmd.Parameters.AddWithValue("@Cs", callsignStasiun.Trim().ToUpper())
                cmd.Parameters.AddWithValue("@Co", callsignOperator.Trim().ToUpper())
                cmd.Parameters.AddWithValue("@Grid", grid.Trim().ToUpper())
                ' Uses local time, not UTC, in a sortable text form such as "2024-01-31 14:05:00".
                cmd.Parameters.AddWithValue("@Tgl", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                newId = Convert.ToInt64(cmd.ExecuteScalar())
            End Using

            ' Jika ini kegiatan pertama, pindahkan semua QSO tanpa kegiatan ke sini
            If kegiatanPertama Then
                ' Same condition as PindahkanQsoTanpaKegiatan, run on the open connection so that
                ' it uses newId directly.
                Using cmdMigrasi As New SQLiteCommand("UPDATE QSO SET KegiatanId = @Id WHERE KegiatanId = 0 OR KegiatanId IS NULL", conn)
                    cmdMigrasi.Parameters.AddWithValue("@Id", newId)
                    cmdMigrasi.ExecuteNonQuery()
                End Using
            End If

            Return newId
        End Using
    End Function

    ''' <summary>
    ''' Normalises the fields the same way as InsertKegiatan, so edited and new rows compare alike.
    ''' QSO rows are not touched.
    ''' </summary>
    Public Sub UpdateKegiatan(id As Integer, nama As String, callsignStasiun As String, callsignOperator As String, grid As String)
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            Dim sql As String = "UPDATE Kegiatan SET NamaKegiatan=@Nama, CallsignStasiun=@Cs, CallsignOperator=@Co, GridLocator=@Grid WHERE Id=@Id"
            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@Nama", nama.Trim())
                cmd.Parameters.AddWithValue("@Cs", callsignStasiun.Trim().ToUpper())
                cmd.Parameters.AddWithValue("@Co", callsignOperator.Trim().ToUpper())
                cmd.Parameters.AddWithValue("@Grid", grid.Trim().ToUpper())
                cmd.Parameters.AddWithValue("@Id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub DeleteKegiatan(id As Integer)
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            ' The Kegiatan's QSOs are deleted before the Kegiatan row, in one command text that
            ' SQLite runs statement by statement.
            Using cmd As New SQLiteCommand("DELETE FROM QSO WHERE KegiatanId = @Id; DELETE FROM Kegiatan WHERE Id = @Id", conn)
                cmd.Parameters.AddWithValue("@Id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' ── Callbook ────────────────────────────────────

    ' Simpan banyak callbook sekaligus dalam satu transaksi
    Public Sub SimpanCallbookBanyak(daftar As List(Of Dictionary(Of String, String)))
        ' An empty list returns before a connection is opened. Each dictionary must contain
        ' "Callsign", "Nama", "Provinsi" and "Catatan", while "Kota" and "Grid" are optional.
        If daftar.Count = 0 Then Return
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            ' The transaction commits once for the whole batch. If an exception escapes the loop,
            ' for example from a missing key, the transaction is disposed without Commit and none
            ' of the rows are kept.
            Using tx As SQLiteTransaction = conn.BeginTransaction()
                ' INSERT OR REPLACE replaces the whole row on a callsign clash. For Catatan, Kota
                ' and Grid, an empty input falls back to the value already stored, read by the
                ' subqueries before the replace. For example, an empty Catatan with a stored value
                ' "QSL via bureau" keeps that text, while Nama and Provinsi are always
                ' overwritten.
                Dim sql As String = "INSERT OR REPLACE INTO Callbook (Callsign, Nama, Provinsi, Catatan, Kota, Grid) " &
                    "VALUES (@Callsign, @Nama, @Provinsi, COALESCE(NULLIF(@Catatan, ''), (SELECT Catatan FROM Callbook WHERE Callsign = @Callsign)), COALESCE(NULLIF(@Kota, ''), (SELECT Kota FROM Callbook WHERE Callsign = @Callsign)), COALESCE(NULLIF(@Grid, ''), (SELECT Grid FROM Callbook WHERE Callsign = @Callsign)))"
                Using cmd As New SQLiteCommand(sql, conn, tx)
                    ' The parameters are created once and only their values change per row, so the
                    ' same command runs for every entry.
                    Dim pCallsign = cmd.Parameters.Add("@Callsign", System.Data.DbType.String)
                    Dim pNama = cmd.Parameters.Add("@Nama", System.Data.DbType.String)
                    Dim pProvinsi = cmd.Parameters.Add("@Provinsi", System.Data.DbType.String)
                    Dim pCatatan = cmd.Parameters.Add("@Catatan", System.Data.DbType.String)
                    Dim pKota = cmd.Parameters.Add("@Kota", System.Data.DbType.String)
                    Dim pGrid = cmd.Parameters.Add("@Grid", System.Data.DbType.String)
                    For Each baris In daftar
                        ' Trimming and upper-casing make " yb1abc" and "YB1ABC" hit the same
                        ' primary key, so they update one entry instead of creating two.
                        pCallsign.Value = baris("Callsign").Trim().ToUpper()
                        pNama.Value = baris("Nama")
                        pProvinsi.Value = baris("Provinsi")
                        pCatatan.Value = baris("Catatan")
                        ' A missing key gives an empty string, which the COALESCE in the SQL
                        ' treats as "keep the stored value". An invalid grid also becomes empty
                        ' through RapikanGrid, so it never erases a stored grid.
                        pKota.Value = If(baris.ContainsKey("Kota"), baris("Kota"), "")
                        pGrid.Value = If(baris.ContainsKey("Grid"), RapikanGrid(baris("Grid")), "")
                        cmd.ExecuteNonQuery()
                    Next
                End Using
                ' Commit is reached only after every row has executed.
                tx.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Unlike the batch version, Catatan is always overwritten, even with an empty string. An empty
    ''' Kota keeps the stored city.
    ''' </summary>
    Public Sub SimpanCallbook(callsign As String, nama As String, provinsi As String, catatan As String, Optional kota As String = "", Optional grid As String = Nothing)
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            ' Jika grid Nothing: pertahankan grid lama. Jika string kosong: izinkan hapus grid.
            Dim sql As String = "INSERT OR REPLACE INTO Callbook (Callsign, Nama, Provinsi, Catatan, Kota, Grid) " &
                "VALUES (@Callsign, @Nama, @Provinsi, @Catatan, COALESCE(NULLIF(@Kota, ''), (SELECT Kota FROM Callbook WHERE Callsign = @Callsign)), " &
                If(grid Is Nothing, "(SELECT Grid FROM Callbook WHERE Callsign = @Callsign))", "@Grid)")
            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@Callsign", callsign.Trim().ToUpper())
                cmd.Parameters.AddWithValue("@Nama", nama)
                cmd.Parameters.AddWithValue("@Provinsi", provinsi)
                cmd.Parameters.AddWithValue("@Catatan", catatan)
                cmd.Parameters.AddWithValue("@Kota", If(kota, ""))
                ' When grid is Nothing, this parameter is still bound as an empty string, but the
                ' SQL built above does not reference it.
                cmd.Parameters.AddWithValue("@Grid", RapikanGrid(grid))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Simpan hasil cari ke Callbook — tidak menimpa Catatan yang sudah ada
    Public Sub SimpanHasilCariKeCallbook(callsign As String, nama As String, provinsi As String, kota As String, Optional grid As String = "")
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            ' The same normalised key is used for both the UPDATE and the fallback INSERT, so they
            ' address the same row.
            Dim inputUpper = callsign.Trim().ToUpper()
            ' Coba UPDATE dulu agar no-overwrite catatan bekerja
            Dim rows As Integer
            ' An UPDATE is used instead of INSERT OR REPLACE so that Catatan is never touched.
            ' Each other field changes only when the new value is non-empty. For example, an empty
            ' Kota leaves "Bandung" in place.
            Using cmdU As New SQLiteCommand("UPDATE Callbook SET Nama = COALESCE(NULLIF(@Nama, ''), Nama), Provinsi = COALESCE(NULLIF(@Provinsi, ''), Provinsi), Kota = COALESCE(NULLIF(@Kota, ''), Kota), Grid = COALESCE(NULLIF(@Grid, ''), Grid) WHERE Callsign = @Callsign", conn)
                cmdU.Parameters.AddWithValue("@Callsign", inputUpper)
                cmdU.Parameters.AddWithValue("@Nama", If(nama, ""))
                cmdU.Parameters.AddWithValue("@Provinsi", If(provinsi, ""))
                cmdU.Parameters.AddWithValue("@Kota", If(kota, ""))
                cmdU.Parameters.AddWithValue("@Grid", RapikanGrid(grid))
                rows = cmdU.ExecuteNonQuery()
            End Using
            ' Jika belum ada, INSERT baru
            If rows = 0 Then
                ' A new entry starts with an empty Catatan, and a grid that RapikanGrid rejects is
                ' stored as an empty string.
                Using cmdI As New SQLiteCommand("INSERT INTO Callbook (Callsign, Nama, Provinsi, Catatan, Kota, Grid) VALUES (@Callsign, @Nama, @Provinsi, '', @Kota, @Grid)", conn)
                    cmdI.Parameters.AddWithValue("@Callsign", inputUpper)
                    cmdI.Parameters.AddWithValue("@Nama", If(nama, ""))
                    cmdI.Parameters.AddWithValue("@Provinsi", If(provinsi, ""))
                    cmdI.Parameters.AddWithValue("@Kota", If(kota, ""))
                    cmdI.Parameters.AddWithValue("@Grid", RapikanGrid(grid))
                    cmdI.ExecuteNonQuery()
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Looks up by the trimmed upper-case callsign, which matches how every save path stores the
    ''' key. Returns Nothing when the callsign is not found.
    ''' </summary>
    Public Function CariCallbook(callsign As String) As DataRow
        Dim dt As New DataTable
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            Using cmd As New SQLiteCommand("SELECT Callsign, Nama, Provinsi, Catatan, Kota, Grid FROM Callbook WHERE Callsign = @Callsign", conn)
                cmd.Parameters.AddWithValue("@Callsign", callsign.Trim().ToUpper())
                Using adapter As New SQLiteDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
        End Using
        ' Callsign is the primary key, so there is at most one matching row.
        If dt.Rows.Count > 0 Then Return dt.Rows(0)
        Return Nothing
    End Function

    Public Function AmbilSemuaCallbook(Optional filter As String = "") As DataTable
        Dim dt As New DataTable
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            Dim sql As String = "SELECT Callsign, Nama, Kota, Provinsi, Grid, Catatan FROM Callbook"
            ' A whitespace-only filter lists the whole callbook. Otherwise the same "%text%"
            ' pattern is tried against Callsign, Nama and Kota, and a row that matches any of them
            ' is returned.
            If Not String.IsNullOrWhiteSpace(filter) Then
                sql &= " WHERE Callsign LIKE @Filter OR Nama LIKE @Filter OR Kota LIKE @Filter"
            End If
            sql &= " ORDER BY Callsign ASC"
            Using cmd As New SQLiteCommand(sql, conn)
                If Not String.IsNullOrWhiteSpace(filter) Then
                    cmd.Parameters.AddWithValue("@Filter", "%" & filter & "%")
                End If
                Using adapter As New SQLiteDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' The callsign is normalised the same way it was stored, so " yb1abc " deletes YB1ABC.
    ''' </summary>
    Public Sub HapusCallbook(callsign As String)
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            Using cmd As New SQLiteCommand("DELETE FROM Callbook WHERE Callsign = @Callsign", conn)
                cmd.Parameters.AddWithValue("@Callsign", callsign.Trim().ToUpper())
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Clears only the callbook. QSO rows, including their copied Nama, Kota and Grid, are not
    ''' affected.
    ''' </summary>
    Public Sub HapusSemuaCallbook()
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            Using cmd As New SQLiteCommand("DELETE FROM Callbook", conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Validasi format Maidenhead: 2 huruf (A-R) + 2 angka + opsional 2 huruf tambahan (A-X)
    Public Function RapikanGrid(grid As String) As String
        ' Nothing becomes an empty string before trimming, so the function never throws on a
        ' missing grid.
        grid = If(grid, "").Trim().ToUpper()
        ' Accepts a 4- or 6-character locator. " jo12ab " becomes "JO12AB" and "JO12" passes,
        ' while "JO1", "ZZ12" (Z is past R) and "JO12AZ" (Z is past X) all give an empty string.
        If System.Text.RegularExpressions.Regex.IsMatch(grid, "^[A-R]{2}[0-9]{2}([A-X]{2})?$") Then
            Return grid
        End If
        Return ""  ' Grid tidak valid, kembalikan kosong
    End Function

    ''' <summary>
    ''' Counts every callbook entry, and ignores any filter used by AmbilSemuaCallbook.
    ''' </summary>
    Public Function HitungCallbook() As Integer
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            Using cmd As New SQLiteCommand("SELECT COUNT(*) FROM Callbook", conn)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function
End Module
