' Keeps a contact log (table QSO), a callbook keyed by callsign and a list of activities (table
' Kegiatan) in one SQLite file beside the executable. InitializeDatabase creates the file and
' schema, including the KegiatanId column that ties each QSO to an activity, and every other
' method assumes that has already happened. Each public method opens its own connection from
' DbPath, runs its statements and closes it, so no connection or transaction is shared between
' calls. A KegiatanId of 0 or NULL marks a QSO with no activity, and InsertKegiatan and
' PindahkanQsoTanpaKegiatan move such rows into a real activity. Callsign lookups trim and
' upper-case their argument, so they match only rows stored in that form.
Imports System.Data.SQLite
Imports System.IO

Module Database

    ' Lokasi file database: folder yang sama dengan .exe aplikasi
    Public ReadOnly Property DbPath As String
        Get
            ' Application.StartupPath is the folder of the running executable, so the log lives
            ' with the program and that folder must be writable for any insert or update to
            ' succeed.
            Return Path.Combine(Application.StartupPath, "qsolog.db")
        End Get
    End Property

    ' Cek apakah file database sudah ada, jika belum buat baru dan set strukturnya (Table)
    Public Sub InitializeDatabase()
        ' Buat file db jika belum ada
        If Not File.Exists(DbPath) Then
            ' CreateFile writes an empty SQLite file with no tables; the CREATE statements below
            ' fill it, so a missing file and a file without tables end up on the same path.
            SQLiteConnection.CreateFile(DbPath)
        End If

        ' Version=3 selects the SQLite 3 format; the same connection string is built in every
        ' method of the module, so changing the location or options means changing each of them.
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()

            ' Buat tabel utama log QSO
            Dim sqlCreateTable As String =
                "CREATE TABLE IF NOT EXISTS QSO (" &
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

            ' IF NOT EXISTS leaves an existing table and its rows untouched, which is what lets
            ' this method run on every start without losing data.
            Using cmd As New SQLiteCommand(sqlCreateTable, conn)
                cmd.ExecuteNonQuery()
            End Using

            ' Buat tabel Callbook (Daftar Kawan)
            Dim sqlCreateCallbook As String =
                "CREATE TABLE IF NOT EXISTS Callbook (" &
                "Callsign TEXT PRIMARY KEY," &
                "Nama TEXT," &
                "Provinsi TEXT," &
                "Catatan TEXT" &
                ")"

            ' Callsign is the primary key, which is what makes the INSERT OR REPLACE in
            ' SimpanCallbook and SimpanCallbookBanyak overwrite an existing entry instead of
            ' adding a second one.
            Using cmd As New SQLiteCommand(sqlCreateCallbook, conn)
                cmd.ExecuteNonQuery()
            End Using

            ' Buat tabel Kegiatan
            Dim sqlCreateKegiatan As String =
                "CREATE TABLE IF NOT EXISTS Kegiatan (" &
                "Id INTEGER PRIMARY KEY AUTOINCREMENT," &
                "NamaKegiatan TEXT NOT NULL," &
                "CallsignStasiun TEXT," &
                "CallsignOperator TEXT," &
                "GridLocator TEXT," &
                "TanggalDibuat TEXT" &
                ")"

            ' Kegiatan.Id is the value QSO.KegiatanId refers to; no foreign key is declared, so
            ' that link is kept only by the methods in this module.
            Using cmd As New SQLiteCommand(sqlCreateKegiatan, conn)
                cmd.ExecuteNonQuery()
            End Using

            ' Tambahkan kolom KegiatanId ke tabel QSO (untuk Database lama yang sudah ada)
            CobaTambahKolom(conn, "QSO", "KegiatanId", "INTEGER DEFAULT 0")
        End Using
    End Sub

    ''' <summary>
    ''' The QSO CREATE statement has no KegiatanId column, so on a new file this ALTER succeeds and
    ''' adds it with default 0. On every later start the column already exists, the ALTER throws and
    ''' the exception is dropped. New files and older files therefore end up with the same schema.
    ''' </summary>
    Private Sub CobaTambahKolom(conn As SQLiteConnection, tabel As String, kolom As String, tipe As String)
        Try
            Using cmd As New SQLiteCommand("ALTER TABLE " & tabel & " ADD COLUMN " & kolom & " " & tipe, conn)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Abaikan error jika kolom sudah ada
        End Try
    End Sub

    ' Masukkan log QSO baru ke database
    Public Sub TambahQSO(callsign As String, band As String, freq As String, mode As String,
                         tanggalUtc As String, waktuUtc As String, rstSent As String, rstRcvd As String,
                         nama As String, provinsi As String, catatan As String)
        ' KegiatanId 0 marks a QSO with no activity. Such rows do not appear in AmbilSemuaQSO for
        ' any real activity until InsertKegiatan or PindahkanQsoTanpaKegiatan assign them one.
        TambahQSO(0, callsign, band, freq, mode, tanggalUtc, waktuUtc, rstSent, rstRcvd, nama, provinsi, catatan)
    End Sub

    Public Sub TambahQSO(kegiatanId As Integer, callsign As String, band As String, freq As String, mode As String,
                         tanggalUtc As String, waktuUtc As String, rstSent As String, rstRcvd As String,
                         nama As String, provinsi As String, catatan As String)
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            ' Values are stored exactly as passed, with no trimming or upper-casing.
            ' CekDuplikatQSO, HitungRiwayatCallsign and AmbilRiwayatCallsign upper-case their
            ' argument, so a row is found by them only if its callsign was passed here already
            ' trimmed and in upper case.
            Dim sql As String = "INSERT INTO QSO (KegiatanId, Callsign, Band, Freq, Mode, TanggalUTC, WaktuUTC, RSTSent, RSTRcvd, Nama, Provinsi, Catatan) " &
                                "VALUES (@KegiatanId, @Callsign, @Band, @Freq, @Mode, @TanggalUTC, @WaktuUTC, @RSTSent, @RSTRcvd, @Nama, @Provinsi, @Catatan)"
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
                cmd.Parameters.AddWithValue("@Provinsi", provinsi)
                cmd.Parameters.AddWithValue("@Catatan", catatan)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Pindahkan semua QSO tanpa kegiatan ke kegiatan tertentu (buat nyelametin log lama)
    Public Sub PindahkanQsoTanpaKegiatan(kegiatanId As Integer)
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            ' Both 0, which is the column default and the value the short TambahQSO overload
            ' writes, and NULL count as no activity. For example, rows holding KegiatanId 0, NULL
            ' and 2, moved with kegiatanId 5, become 5, 5 and 2.
            Using cmd As New SQLiteCommand("UPDATE QSO SET KegiatanId = @KegiatanId WHERE KegiatanId = 0 OR KegiatanId IS NULL", conn)
                cmd.Parameters.AddWithValue("@KegiatanId", kegiatanId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Ambil semua QSO dengan filter opsional
    Public Function AmbilSemuaQSO(kegiatanId As Integer, Optional filterCallsign As String = "", Optional filterBand As String = "", Optional filterMode As String = "") As DataTable
        Dim dt As New DataTable()

        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            Dim sql As String = "SELECT Id, Callsign, Band, Freq, Mode, TanggalUTC, WaktuUTC, RSTSent, RSTRcvd, Nama, Provinsi, Catatan " &
                                "FROM QSO WHERE KegiatanId = @KegiatanId"

            ' Each filter adds a clause only when it is non-blank, and the matching parameter is
            ' added below under the same test, so the two sets of tests have to stay in step.
            If Not String.IsNullOrWhiteSpace(filterCallsign) Then
                ' The value is wrapped in % so it matches anywhere in the callsign, and SQLite's
                ' LIKE ignores ASCII case. For example, "yb1" becomes "%yb1%" and matches both
                ' "YB1ABC" and "XYB1". The Band and Mode tests below are exact, case-sensitive
                ' matches.
                sql &= " AND Callsign LIKE @Filter"
            End If

            If Not String.IsNullOrWhiteSpace(filterBand) Then
                sql &= " AND Band = @FilterBand"
            End If

            If Not String.IsNullOrWhiteSpace(filterMode) Then
                sql &= " AND Mode = @FilterMode"
            End If

            ' Newest insert first. Example: kegiatanId 3, filterBand "20m" and the other filters
            ' blank produce "... WHERE KegiatanId = @KegiatanId AND Band = @FilterBand ORDER BY Id
            ' DESC".
            sql &= " ORDER BY Id DESC"

            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@KegiatanId", kegiatanId)
                If Not String.IsNullOrWhiteSpace(filterCallsign) Then
                    cmd.Parameters.AddWithValue("@Filter", $"%{filterCallsign}%")
                End If
                If Not String.IsNullOrWhiteSpace(filterBand) Then
                    cmd.Parameters.AddWithValue("@FilterBand", filterBand)
                End If
                If Not String.IsNullOrWhiteSpace(filterMode) Then
                    cmd.Parameters.AddWithValue("@FilterMode", filterMode)
                End If

                ' Fill builds the DataTable columns from the SELECT list, so the twelve columns
                ' are present even when no row matches.
                Using adapter As New SQLiteDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
        End Using

        Return dt
    End Function

    ' Cek apakah QSO dengan callsign + band + mode + tanggal yang sama sudah ada dalam kegiatan ini
    Public Function CekDuplikatQSO(kegiatanId As Integer, callsign As String, band As String, mode As String, tanggalUtc As String) As DataRow
        Dim dt As New DataTable()

        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            ' A QSO is a duplicate when callsign, band, mode and UTC date all match within the
            ' same activity. WaktuUTC is not compared but is returned with the earlier row's Id.
            ' For example, YB1ABC on 40m SSB logged at 10:05 and again at 14:30 on the same date
            ' reports the 10:05 row.
            Dim sql As String = "SELECT Id, WaktuUTC FROM QSO " &
                                "WHERE KegiatanId = @KegiatanId AND Callsign = @Callsign " &
                                "AND Band = @Band AND Mode = @Mode AND TanggalUTC = @Tanggal " &
                                "LIMIT 1"

            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@KegiatanId", kegiatanId)
                ' Only the callsign is normalized, and it must not be Nothing. Band, mode and date
                ' must be given in exactly the stored form to match.
                cmd.Parameters.AddWithValue("@Callsign", callsign.Trim().ToUpper())
                cmd.Parameters.AddWithValue("@Band", band)
                cmd.Parameters.AddWithValue("@Mode", mode)
                cmd.Parameters.AddWithValue("@Tanggal", tanggalUtc)

                Using adapter As New SQLiteDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
        End Using

        ' Nothing means no earlier contact exists. Otherwise the row carries the Id and WaktuUTC
        ' of the earlier contact.
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

    ' Cek berapa kali callsign muncul di riwayat QSO (semua kegiatan)
    Public Function HitungRiwayatCallsign(callsign As String) As Integer
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            ' The count covers all activities, unlike the KegiatanId-scoped queries. COUNT(*)
            ' always yields one row, so a callsign that was never logged gives 0.
            Using cmd As New SQLiteCommand("SELECT COUNT(*) FROM QSO WHERE Callsign = @Callsign", conn)
                cmd.Parameters.AddWithValue("@Callsign", callsign.Trim().ToUpper())
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ' Ambil riwayat kontak callsign tertentu (semua kegiatan)
    Public Function AmbilRiwayatCallsign(callsign As String, Optional maxBaris As Integer = 5) As DataTable
        Dim dt As New DataTable()

        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            ' With ORDER BY Id DESC the limit keeps the most recent contacts. For example, 12
            ' stored contacts and maxBaris 5 return the five with the highest Id. A negative LIMIT
            ' means no limit in SQLite, so maxBaris -1 returns them all.
            Dim sql As String = "SELECT Band, Mode, TanggalUTC, WaktuUTC FROM QSO " &
                                "WHERE Callsign = @Callsign " &
                                "ORDER BY Id DESC LIMIT @Maks"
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

    ' Hitung statistik sederhana untuk kegiatan ini: total QSO, callsign unik, band unik
    Public Sub AmbilStatistik(kegiatanId As Integer, ByRef totalQso As Integer, ByRef callsignUnik As Integer, ByRef bandUnik As Integer)
        totalQso = 0
        callsignUnik = 0
        bandUnik = 0

        ' All three counts share one connection and the same activity filter. For example, rows
        ' (YB1ABC, 40m), (YB1ABC, 20m) and (YC2XYZ, 40m) give totalQso 3, callsignUnik 2 and
        ' bandUnik 2.
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()

            ' Total QSO
            Using cmd As New SQLiteCommand("SELECT COUNT(*) FROM QSO WHERE KegiatanId = @KegiatanId", conn)
                cmd.Parameters.AddWithValue("@KegiatanId", kegiatanId)
                totalQso = Convert.ToInt32(cmd.ExecuteScalar())
            End Using

            ' Callsign unik
            Using cmd As New SQLiteCommand("SELECT COUNT(DISTINCT Callsign) FROM QSO WHERE KegiatanId = @KegiatanId", conn)
                ' DISTINCT compares text case-sensitively, so "yb1abc" and "YB1ABC" count as two
                ' callsigns.
                cmd.Parameters.AddWithValue("@KegiatanId", kegiatanId)
                callsignUnik = Convert.ToInt32(cmd.ExecuteScalar())
            End Using

            ' Band unik
            Using cmd As New SQLiteCommand("SELECT COUNT(DISTINCT Band) FROM QSO WHERE KegiatanId = @KegiatanId", conn)
                ' COUNT(DISTINCT) skips NULL, so a QSO with a NULL band adds to totalQso but not
                ' to bandUnik, while an empty-string band counts as one distinct band.
                cmd.Parameters.AddWithValue("@KegiatanId", kegiatanId)
                bandUnik = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Sub

    ' Update satu baris QSO (berdasarkan Id)
    Public Sub UpdateQSO(id As Integer, callsign As String, band As String, freq As String, mode As String,
                         tanggalUtc As String, waktuUtc As String, rstSent As String, rstRcvd As String,
                         nama As String, provinsi As String, catatan As String)
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            ' KegiatanId is not in the SET list, so editing a QSO never moves it to another
            ' activity. An Id that matches no row changes nothing and raises no error.
            Dim sql As String = "UPDATE QSO SET Callsign=@Callsign, Band=@Band, Freq=@Freq, Mode=@Mode, " &
                                "TanggalUTC=@TanggalUTC, WaktuUTC=@WaktuUTC, RSTSent=@RSTSent, RSTRcvd=@RSTRcvd, " &
                                "Nama=@Nama, Provinsi=@Provinsi, Catatan=@Catatan WHERE Id=@Id"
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
                cmd.Parameters.AddWithValue("@Id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Ambil satu baris QSO berdasarkan Id
    Public Function AmbilSatuQSO(id As Integer) As DataRow
        Dim dt As New DataTable()

        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            ' SELECT * also returns KegiatanId, which CobaTambahKolom appended, so it comes after
            ' Catatan in column order.
            Using cmd As New SQLiteCommand("SELECT * FROM QSO WHERE Id = @Id", conn)
                cmd.Parameters.AddWithValue("@Id", id)
                Using adapter As New SQLiteDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
        End Using

        ' Nothing is returned when the Id does not exist, for example after HapusQSO has removed
        ' it.
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

    ' Hapus satu baris QSO (berdasarkan Id)
    Public Sub HapusQSO(id As Integer)
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            ' AUTOINCREMENT Ids are not reused after a delete, so a removed Id can never later
            ' refer to a different QSO.
            Using cmd As New SQLiteCommand("DELETE FROM QSO WHERE Id = @Id", conn)
                cmd.Parameters.AddWithValue("@Id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Hapus semua QSO untuk kegiatan tertentu
    Public Sub HapusSemuaQSO(kegiatanId As Integer)
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            ' Only the QSO rows are deleted and the Kegiatan row itself stays, unlike
            ' DeleteKegiatan, which removes both.
            Using cmd As New SQLiteCommand("DELETE FROM QSO WHERE KegiatanId = @KegiatanId", conn)
                cmd.Parameters.AddWithValue("@KegiatanId", kegiatanId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Ambil daftar semua kegiatan beserta jumlah QSO
    Public Function GetKegiatanList() As DataTable
        Dim dt As New DataTable()
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            ' The correlated subquery counts the QSOs of each activity, so an activity with no
            ' contacts still appears with JumlahQso 0. The newest activity comes first.
            Dim sql As String = "SELECT K.Id, K.NamaKegiatan, K.CallsignStasiun, K.CallsignOperator, " &
                                "K.GridLocator, K.TanggalDibuat, " &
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

    ' Simpan kegiatan baru (Has default logic: assign orphan QSOs to this if first activity)
    Public Function InsertKegiatan(nama As String, callsignStasiun As String, callsignOperator As String, grid As String) As Long
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()

            Dim isFirst As Boolean = False
            ' The count is taken before the insert. It is 0 only when no activity exists yet,
            ' which is the one case in which QSOs without an activity are claimed below.
            Using cmdCount As New SQLiteCommand("SELECT COUNT(*) FROM Kegiatan", conn)
                isFirst = (Convert.ToInt32(cmdCount.ExecuteScalar()) = 0)
            End Using

            ' The trailing SELECT last_insert_rowid() runs on the same connection right after the
            ' INSERT, and ExecuteScalar hands back its value as the new activity Id.
            Dim sql As String = "INSERT INTO Kegiatan (NamaKegiatan, CallsignStasiun, CallsignOperator, GridLocator, TanggalDibuat) " &
                                "VALUES (@Nama, @Cs, @Co, @Grid, @Tgl); SELECT last_insert_rowid();"
            Dim newId As Long
            Using cmd As New SQLiteCommand(sql, conn)
                ' The name, callsigns and grid are trimmed, and all but the name are upper-cased,
                ' so none of them may be Nothing. UpdateKegiatan applies the same normalization.
                cmd.Parameters.AddWithValue("@Nama", nama.Trim())
                cmd.Parameters.AddWithValue("@Cs", callsignStasiun.Trim().ToUpper())
                cmd.Parameters.AddWithValue("@Co", callsignOperator.Trim().ToUpper())
                cmd.Parameters.AddWithValue("@Grid", grid.Trim().ToUpper())
                ' The creation time uses the local clock, not UTC like the QSO fields. Its
                ' fixed-width format makes text order equal time order.
                cmd.Parameters.AddWithValue("@Tgl", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                newId = Convert.ToInt64(cmd.ExecuteScalar())
            End Using

            ' Example: with no activity yet and 40 QSOs holding KegiatanId 0, creating the first
            ' activity with Id 1 sets all 40 to 1. Creating a second activity later leaves the QSO
            ' table unchanged.
            If isFirst Then
                Using updateCmd As New SQLiteCommand("UPDATE QSO SET KegiatanId = @Id WHERE KegiatanId = 0 OR KegiatanId IS NULL", conn)
                    updateCmd.Parameters.AddWithValue("@Id", newId)
                    updateCmd.ExecuteNonQuery()
                End Using
            End If

            Return newId
        End Using
    End Function

    ' Ubah data kegiatan
    Public Sub UpdateKegiatan(id As Integer, nama As String, callsignStasiun As String, callsignOperator As String, grid As String)
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            ' TanggalDibuat and Id are not in the SET list, so an edited activity keeps its
            ' creation time and its QSOs.
            Dim sql As String = "UPDATE Kegiatan SET NamaKegiatan=@Nama, CallsignStasiun=@Cs, " &
                                "CallsignOperator=@Co, GridLocator=@Grid WHERE Id=@Id"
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

    ' Hapus kegiatan (serta semua QSO-nya)
    Public Sub DeleteKegiatan(id As Integer)
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            ' Both DELETEs run in one command with the same @Id, QSO rows first. The activity's
            ' contacts therefore go with it instead of remaining with a KegiatanId that matches no
            ' activity.
            Using cmd As New SQLiteCommand("DELETE FROM QSO WHERE KegiatanId = @Id; DELETE FROM Kegiatan WHERE Id = @Id", conn)
                cmd.Parameters.AddWithValue("@Id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Simpan daftar callbook sekaligus (hemat waktu pakai Transaction)
    Public Sub SimpanCallbookBanyak(daftar As List(Of Dictionary(Of String, String)))
        ' An empty list returns before any connection is opened, and a Nothing list would throw
        ' here.
        If daftar.Count = 0 Then Return

        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            ' All rows are written in one transaction. If any row throws before Commit, disposing
            ' the uncommitted transaction rolls it back, so none of the list is saved.
            Using tx As SQLiteTransaction = conn.BeginTransaction()
                Dim sql As String = "INSERT OR REPLACE INTO Callbook (Callsign, Nama, Provinsi, Catatan) " &
                                    "VALUES (@Callsign, @Nama, @Provinsi, @Catatan)"
                Using cmd As New SQLiteCommand(sql, conn, tx)
                    ' The four parameters are created once and only their values change per entry,
                    ' so one command object serves the whole list.
                    Dim pCallsign = cmd.Parameters.Add("@Callsign", Data.DbType.String)
                    Dim pNama = cmd.Parameters.Add("@Nama", Data.DbType.String)
                    Dim pProv = cmd.Parameters.Add("@Provinsi", Data.DbType.String)
                    Dim pCatatan = cmd.Parameters.Add("@Catatan", Data.DbType.String)

                    For Each dict In daftar
                        ' Each dictionary must hold the keys Callsign, Nama, Provinsi and Catatan,
                        ' or the indexer throws KeyNotFoundException. Entries that normalize to
                        ' the same callsign overwrite one another, so "yb0abc" followed by "YB0ABC
                        ' " leaves one row with the second entry's data.
                        pCallsign.Value = dict("Callsign").Trim().ToUpper()
                        pNama.Value = dict("Nama")
                        pProv.Value = dict("Provinsi")
                        pCatatan.Value = dict("Catatan")
                        cmd.ExecuteNonQuery()
                    Next
                End Using
                tx.Commit()
            End Using
        End Using
    End Sub

    ' Simpan atau update callbook
    Public Sub SimpanCallbook(callsign As String, nama As String, provinsi As String, catatan As String)
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            ' INSERT OR REPLACE removes any existing row for the callsign and writes a new one, so
            ' all three other fields take the passed values, empty ones included.
            Dim sql As String = "INSERT OR REPLACE INTO Callbook (Callsign, Nama, Provinsi, Catatan) " &
                                "VALUES (@Callsign, @Nama, @Provinsi, @Catatan)"
            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@Callsign", callsign.Trim().ToUpper())
                cmd.Parameters.AddWithValue("@Nama", nama)
                cmd.Parameters.AddWithValue("@Provinsi", provinsi)
                cmd.Parameters.AddWithValue("@Catatan", catatan)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Cari data di callbook berdasarkan callsign
    Public Function CariCallbook(callsign As String) As DataRow
        Dim dt As New DataTable()
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            ' This is an exact match on the primary key, so at most one row comes back. The
            ' argument is normalized the same way the save methods normalize before storing.
            Using cmd As New SQLiteCommand("SELECT Callsign, Nama, Provinsi, Catatan FROM Callbook WHERE Callsign = @Callsign", conn)
                cmd.Parameters.AddWithValue("@Callsign", callsign.Trim().ToUpper())
                Using adapter As New SQLiteDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
        End Using

        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

    ' Ambil semua data callbook (bisa di filter opsional)
    Public Function AmbilSemuaCallbook(Optional filter As String = "") As DataTable
        Dim dt As New DataTable()
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            Dim sql As String = "SELECT Callsign, Nama, Provinsi, Catatan FROM Callbook"
            ' One @Filter serves both columns. For example, "budi" becomes "%budi%" and matches
            ' any entry whose callsign or name contains it, ignoring ASCII case. A blank filter
            ' returns the whole callbook sorted by callsign.
            If Not String.IsNullOrWhiteSpace(filter) Then
                sql &= " WHERE Callsign LIKE @Filter OR Nama LIKE @Filter"
            End If
            sql &= " ORDER BY Callsign ASC"

            Using cmd As New SQLiteCommand(sql, conn)
                If Not String.IsNullOrWhiteSpace(filter) Then
                    cmd.Parameters.AddWithValue("@Filter", $"%{filter}%")
                End If
                Using adapter As New SQLiteDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ' Hapus callsign dari callbook
    Public Sub HapusCallbook(callsign As String)
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            Using cmd As New SQLiteCommand("DELETE FROM Callbook WHERE Callsign = @Callsign", conn)
                ' Normalizing matches the stored form, so "yb0abc " removes "YB0ABC". A callsign
                ' not in the callbook changes nothing.
                cmd.Parameters.AddWithValue("@Callsign", callsign.Trim().ToUpper())
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Hapus semua data di callbook
    Public Sub HapusSemuaCallbook()
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            ' Every callbook entry is removed, while the QSO and Kegiatan tables are left as they
            ' are.
            Using cmd As New SQLiteCommand("DELETE FROM Callbook", conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Hitung jumlah data dalam callbook
    Public Function HitungCallbook() As Integer
        Using conn As New SQLiteConnection($"Data Source={DbPath};Version=3;")
            conn.Open()
            Using cmd As New SQLiteCommand("SELECT COUNT(*) FROM Callbook", conn)
                ' COUNT(*) returns one row even for an empty table, giving 0.
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

End Module
