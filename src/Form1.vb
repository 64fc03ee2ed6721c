' Main logging window for one activity at a time: the constructor builds every panel in code and
' wires the events, and Form1_Load sets up the database and then requires an activity from Form3,
' closing the window if none is chosen. Each QSO goes through the entry panel, is checked for
' duplicates, and is saved, edited or deleted through the Database module under kegiatanId, after
' which the grid and the statistics are reloaded. Typing a callsign uppercases it, checks earlier
' contacts and, after a 400 ms pause, looks the call up in the local callbook and then online.
' Band and mode choices fill in a frequency from a table and send it to the radio over CAT, while
' radio replies arrive off the UI thread and are passed back through BeginInvoke. Two shared
' flags, sedangIsiOtomatis and abaikanRadioSampai, keep code-driven fills, radio echoes and
' operator input from overwriting each other, and the ADIF and Cabrillo exports read the same
' activity rows sorted by UTC date and time.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Menyimpan identitas kegiatan yang sedang aktif (dipilih dari Form3).
    Private kegiatanId As Integer = -1
    ''' <summary>
    ''' This field and the three strings below are set only by PilihKegiatan from the chosen
    ''' activity. They feed the header labels, the export file names, the ADIF header and station
    ''' fields, and the Cabrillo CALLSIGN, OPERATORS and GRID-LOCATOR lines.
    ''' </summary>
    Private kegiatanNama As String = ""
    Private kegiatanCallsignStasiun As String = ""
    Private kegiatanCallsignOperator As String = ""
    Private kegiatanGrid As String = ""

    ''' <summary>
    ''' Ticks once a second after SusunHeader starts it, redrawing both clocks and re-laying out the
    ''' right side of the header.
    ''' </summary>
    Private tmrJamUtc As New Timer()

    ''' <summary>
    ''' Runs at 40 ms and turns the header wheel 6 degrees per tick, so a full turn takes 360 / 6 =
    ''' 60 ticks, or 2.4 seconds.
    ''' </summary>
    Private tmrRoda As New Timer()
    ''' <summary>
    ''' Stays Nothing when roda.png is not next to the executable, in which case picRoda_Paint
    ''' returns without drawing.
    ''' </summary>
    Private gambarRoda As Image = Nothing
    ''' <summary>
    ''' Kept within 0 to 359 by tmrRoda_Tick and used as the rotation angle in picRoda_Paint.
    ''' </summary>
    Private sudutRoda As Single = 0

    'ID dari record yang sedang diedit (-1 berarti mode baru/tambah).
    Private idSedangDiedit As Integer = -1
    ''' <summary>
    ''' Its interval is set to 15 seconds in Form1_Load. It is stopped while forced offline mode is
    ''' checked and restarted when that box is cleared.
    ''' </summary>
    Private timerKoneksi As New Timer()

    '-- Pencarian otomatis Callbook saat callsign diketik --'
    Private tmrCariCallsign As New Timer() With {.Interval = 400}

    '-- Mode input suffix (opsional, dinyalakan via tombol SFX) --'
    ' Saat ON: kursor otomatis loncat ke depan (di atas prefix) sehingga
    ' operator cukup mengetik suffix dulu (mis. SYRENIX), lalu prefix (YD1)
    ' di-prepend otomatis tanpa harus naik manual pakai Ctrl+Home.
    Private suffixAktif As Boolean = False
    ' Saat OFF: suffix tidak diubah, pengetikan normal tanpa modifikasi.
    Private suffixSudahLompat As Boolean = False   ' sudah lompat di awal untuk entry ini?
    ''' <summary>
    ''' One ToolTip shared by the header, the SFX label, the radio settings button and the radio
    ''' status label, where it holds the long diagnosis text.
    ''' </summary>
    Private tipForm As New ToolTip()

    '-- Integrasi Radio (CAT) --'
    Private ReadOnly radio As New RadioCat()
    ''' <summary>
    ''' Loaded once when the form is built and never reassigned. After the settings dialog closes
    ''' with OK, the code reads the same instance again, so any changes must already be in this
    ''' object.
    ''' </summary>
    Private pengaturanRadio As RadioSetting = RadioSetting.Muat()
    ''' <summary>
    ''' Its interval comes from PollingMs but never drops below 100 ms, and it runs only between
    ''' HubungkanRadio and PutuskanRadio.
    ''' </summary>
    Private tmrRadio As New Timer()
    ''' <summary>
    ''' Reset to 0 on every connect. tmrRadio_Tick increments it before testing Mod 4 = 1, so ticks
    ''' 1, 5 and 9 ask for the mode and all other ticks ask for the frequency.
    ''' </summary>
    Private pollCounter As Integer = 0
    ' Sementara abaikan update frekuensi dari radio (mis. sehabis operator ganti band), supaya form menang.
    Private abaikanRadioSampai As DateTime = DateTime.MinValue
    ''' <summary>
    ''' While True, PerbaruiFrekuensiOtomatis and KirimFormKeRadio do nothing and typing in the
    ''' frequency box is not treated as user input. Each setter clears it in a Finally block.
    ''' </summary>
    Private sedangIsiOtomatis As Boolean = False       ' true selama kode yang mengisi frekuensi otomatis
    ''' <summary>
    ''' Set by TextChanged only when the frequency box has focus and the change is not automatic. It
    ''' is cleared by the Validated handler just before that handler sends the value to the radio.
    ''' </summary>
    Private freqDiketikUser As Boolean = False         ' true = nilai frekuensi terkini dari input user (kirim ke radio saat Enter)

    '-- Skema warna & ukuran jendela default --'
    Private ReadOnly warnaLatar As Color = Color.FromArgb(235, 244, 253)     ' Baby blue untuk background
    Private ReadOnly warnaAksen As Color = Color.FromArgb(41, 128, 185)      ' Biru sedang (tetap dipakai untuk aksen)
    Private ReadOnly warnaTombol As Color = Color.FromArgb(174, 214, 241)    ' Baby blue untuk tombol
    Private ReadOnly warnaTombolHover As Color = Color.FromArgb(133, 193, 233) ' Baby blue lebih gelap (hover)
    Private ReadOnly warnaKotak As Color = Color.White                       ' Putih untuk input area
    Private ReadOnly warnaTeksGelap As Color = Color.FromArgb(21, 67, 96)    ' Biru gelap untuk teks
    ''' <summary>
    ''' Label and input fonts shared by every field that TambahField lays out, so all entry rows
    ''' keep one size.
    ''' </summary>
    Private ReadOnly fontLabel As New Font("Segoe UI", 8, FontStyle.Regular)
    Private ReadOnly fontInput As New Font("Segoe UI", 9, FontStyle.Regular)
    ''' <summary>
    ''' Starting client width, given to each top panel before docking. The fixed left positions that
    ''' use 988 for right-anchored buttons assume this width minus a 12 pixel margin.
    ''' </summary>
    Private Const LEBAR_AWAL As Integer = 1000

    '-- Frekuensi umum per basis-band + mode (untuk auto-isi frekuensi) --'
    Private ReadOnly frekuensiUmum As New Dictionary(Of String, String) From {
        {"160M|FT8", "1.840"}, {"160M|FT4", "1.840"}, {"160M|SSB", "1.900"}, {"160M|CW", "1.810"},
        {"80M|FT8", "3.573"}, {"80M|FT4", "3.575"}, {"80M|SSB", "3.750"}, {"80M|CW", "3.510"},
        {"40M|FT8", "7.074"}, {"40M|FT4", "7.0475"}, {"40M|SSB", "7.130"}, {"40M|CW", "7.020"},
        {"20M|FT8", "14.074"}, {"20M|FT4", "14.080"}, {"20M|SSB", "14.200"}, {"20M|CW", "14.020"},
        {"30M|FT8", "10.136"}, {"30M|FT4", "10.140"}, {"30M|CW", "10.120"},
        {"17M|FT8", "18.100"}, {"17M|FT4", "18.104"}, {"17M|SSB", "18.130"}, {"17M|CW", "18.080"},
        {"15M|FT8", "21.074"}, {"15M|FT4", "21.140"}, {"15M|SSB", "21.300"}, {"15M|CW", "21.020"},
        {"12M|FT8", "24.915"}, {"12M|FT4", "24.919"}, {"12M|SSB", "24.950"}, {"12M|CW", "24.900"},
        {"10M|FT8", "28.074"}, {"10M|FT4", "28.180"}, {"10M|SSB", "28.400"}, {"10M|CW", "28.020"},
        {"6M|FT8", "50.313"}, {"6M|FT4", "50.318"}, {"6M|SSB", "50.150"}, {"6M|CW", "50.100"},
        {"2M|FT8", "144.174"}, {"2M|SSB", "144.200"}, {"2M|CW", "144.050"},
        {"70CM|FT8", "432.174"}, {"70CM|SSB", "432.100"}, {"70CM|CW", "432.050"}
    }

    'Pesan status tentang logo header (gagal dibaca / tidak ditemukan).
    Private pesanLogo As String = ""
    'Konfigurasi ekspor Cabrillo.
    Private cabrilloSetelan As New SetelanCabrillo()

    ' Diagnosa radio yang terakhir ditampilkan di status bar (supaya tidak spam saat poll berulang).
    Private diagnosaTerakhir As String = ""
    ' Waktu saat menekan "Hubungkan Radio", supaya diagnosa "tidak ada data" tidak muncul
    ' langsung di detik pertama radio baru dibuka dan porta masih idle.
    Private waktuHubungRadio As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Builds the whole UI without a designer. AutoScaleMode None keeps the hard-coded pixel
    ''' positions from being rescaled on high-DPI screens.
    ''' </summary>
    Public Sub New()
        Me.Text = "SYRENIX LOGGER"
        Me.AutoScaleMode = AutoScaleMode.None
        Me.ClientSize = New Size(LEBAR_AWAL, 710)
        Me.MinimumSize = New Size(900, 580)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Font = New Font("Segoe UI", 9)
        Me.BackColor = warnaLatar
        Me.DoubleBuffered = True

        IkonSyrenix.Pasang(Me)

        ' Elemen ditumpuk dari Top ke Bottom - urutan add penting.
        Dim pnlHeader = SusunHeader()
        ' Each Susun function sets up its child controls and some handlers. None of them reads the
        ' state of another panel, so only the Controls.Add order below affects layout.
        Dim pnlRadio = SusunRadio()
        Dim pnlInput = SusunInput()
        Dim pnlFilter = SusunFilter()
        Dim pnlGrid = SusunGrid()
        SusunStatusBar()

        ' Docked controls are laid out from the last one added back to the first. Adding in
        ' reverse therefore stacks header, radio, input and filter from the top, and the status
        ' strip, added last, takes the bottom edge first.
        Me.Controls.Add(pnlGrid)
        Me.Controls.Add(pnlFilter)
        Me.Controls.Add(pnlInput)
        Me.Controls.Add(pnlRadio)
        Me.Controls.Add(pnlHeader)
        Me.Controls.Add(statusBar)

        ' Moving the Fill-docked grid to the front of the z-order makes it the last to be laid
        ' out, so it gets only the space left between the top panels and the status bar.
        pnlGrid.BringToFront()

        ' These handlers are attached after SusunInput has set the default band and mode, so those
        ' first selections raise no frequency update. Form1_Load calls PerbaruiFrekuensiOtomatis
        ' itself instead.
        AddHandler txtCallsign.TextChanged, AddressOf txtCallsign_TextChanged
        AddHandler tmrCariCallsign.Tick, AddressOf tmrCariCallsign_Tick
        AddHandler cboBand.SelectedIndexChanged, AddressOf PerbaruiFrekuensiOtomatis
        AddHandler cboMode.SelectedIndexChanged, AddressOf PerbaruiFrekuensiOtomatis
        AddHandler Me.Load, AddressOf Form1_Load
        ' RadioCat raises these events from its own thread. Both handlers only pass the value to
        ' the UI thread through BeginInvoke.
        AddHandler radio.FrekuensiDiterima, AddressOf Radio_FrekuensiDiterima
        AddHandler radio.ModeDiterima, AddressOf Radio_ModeDiterima
        AddHandler tmrRadio.Tick, AddressOf tmrRadio_Tick

        ' Frekuensi yang diketik operator dikirim ke radio setelah kotak FREQ divalidasi.
        AddHandler txtFreq.TextChanged, Sub()
                                            ' Programmatic fills either set sedangIsiOtomatis or
                                            ' happen while the box has no focus, so only the
                                            ' operator's own typing marks the value to be sent.
                                            If Not sedangIsiOtomatis AndAlso txtFreq.Focused Then freqDiketikUser = True
                                        End Sub
        ' Validated fires when focus leaves the box and validation passes. The flag is cleared
        ' before sending, so one edit reaches the radio once, and only as a frequency with no
        ' mode.
        AddHandler txtFreq.Validated, Sub()
                                          If freqDiketikUser Then
                                              freqDiketikUser = False
                                              KirimFormKeRadio(False)
                                          End If
                                      End Sub

        ' Bersihkan port saat form ditutup agar tidak membuat WSJT-X dkk terkunci.
        AddHandler Me.FormClosing, Sub()
                                       ' The poll timer is stopped before the port is closed, so
                                       ' no further tick can reach a port that is being released.
                                       tmrRadio.Stop()
                                       radio.Tutup()
                                   End Sub
    End Sub

    '**************************************'
    '*  AUTO-UPPERCASE & PENCARIAN SAAT KETIK
    '*  1) Otomatis paksa huruf KAPITAL (sesuai standar Ham/CW).
    '*  2) Setelah berhenti mengetik selama 400ms, otomatis
    '*     mencari callsign di Callbook (lokal lalu internet).
    '**************************************'
    Private Sub txtCallsign_TextChanged(sender As Object, e As EventArgs)
        ' 1. Paksa huruf kapital tanpa memindahkan kursor teks.
        Dim sebelum As Integer = txtCallsign.SelectionStart
        ' Uppercases and strips everything except A-Z and 0-9. For example, "yd1abc/p" becomes
        ' "YD1ABCP", and a pasted "YD1 ABC" becomes "YD1ABC".
        Dim besar As String = System.Text.RegularExpressions.Regex.Replace(txtCallsign.Text.ToUpper(), "[^A-Z0-9]", "")
        ' Assigning Text raises TextChanged again, and the nested call sees clean text and runs
        ' the dupe check and timer logic. The outer call returns at once so that work is not done
        ' twice.
        If besar <> txtCallsign.Text Then
            txtCallsign.Text = besar
            ' Removing characters can shorten the text below the old caret position, so the caret
            ' is clamped to the new end.
            If sebelum > besar.Length Then sebelum = besar.Length
            txtCallsign.SelectionStart = sebelum
            ' Pastikan kursor tetap di tengah saat Suffix aktif (setelah
            ' set teks kursor bisa jadi otomatis pindah ke ujung akhir suffix).
            CekLompatSuffix()
            Return
        Else
            ' An emptied box means a new entry, so the next suffix can jump to the front again.
            If besar.Length = 0 Then suffixSudahLompat = False
            CekLompatSuffix()
        End If

        ' 2. Pencarian otomatis (reset timer tiap ada perubahan).
        '    Saat Suffix aktif, tampilkan dupe hanya jika operator sudah
        '    mengetik angka (menandakan prefix/callsign lengkap). Suffix
        '    1-3 huruf biasanya bukan callsign lengkap, jadi skip dupe-nya.
        Dim tampilDupe As Boolean = True
        ' In suffix mode, text with no digit is treated as a bare suffix such as "ABC". A dupe
        ' line for a partial call would mislead, so no history is shown until a digit appears.
        If suffixAktif AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(besar, "[0-9]") Then
            tampilDupe = False
        End If

        If tampilDupe Then
            CekRiwayatCallsign(besar)
        Else
            lblRiwayat.Text = ""
        End If

        tmrCariCallsign.Stop()
        ' Stop followed by Start restarts the 400 ms countdown on every keystroke, so the lookup
        ' runs only once typing pauses and only for texts of at least 3 characters.
        If besar.Length >= 3 AndAlso tampilDupe Then
            tmrCariCallsign.Start()
        ElseIf Not tampilDupe AndAlso besar.Length > 0 Then
            SetStatus("Mode Suffix: suffix " & besar & " tercatat, sekarang ketik prefix.")
        Else
            ' When idle, a stored logo warning takes priority over "Siap.", so a missing or
            ' unreadable logo stays visible in the status bar.
            SetStatus(If(pesanLogo <> "", pesanLogo, "Siap."))
        End If
    End Sub

    ' Saat Suffix aktif dan belum pernah lompat: begitu tiga huruf A-Z
    ' masuk dengan kursor di ujung teks, pindahkan kursor ke awal teks
    ' sehingga prefix yang diketik berikutnya masuk di depan suffix.
    Private Sub CekLompatSuffix()
        ' Runs at most once per entry. LompatKeAwal sets suffixSudahLompat, and it is cleared only
        ' when the box is emptied or SFX is toggled.
        If Not suffixAktif OrElse suffixSudahLompat Then Return
        Dim b = txtCallsign.Text
        ' All three conditions must hold. Typing "ABC" at the end of the box jumps, "AB" does not
        ' (Space jumps manually), and "AB1" does not because it contains a digit.
        If b.Length = 3 AndAlso txtCallsign.SelectionStart = b.Length _
           AndAlso System.Text.RegularExpressions.Regex.IsMatch(b, "^[A-Z]+$") Then
            LompatKeAwal()
        End If
    End Sub

    ''' <summary>
    ''' The flag is set before the caret moves, so the TextChanged calls caused by the prefix typed
    ''' next do not jump again.
    ''' </summary>
    Private Sub LompatKeAwal()
        suffixSudahLompat = True
        txtCallsign.SelectionStart = 0
        txtCallsign.SelectionLength = 0
    End Sub

    ' Spasi = pindah ke depan (di atas prefix) sehingga prefix bisa diketik.
    Private Sub txtCallsign_KeyDown(sender As Object, e As KeyEventArgs)
        ' Only in suffix mode is Space swallowed, so no blank reaches the text. With an empty box
        ' there is nothing to jump over, and the key is still suppressed.
        If e.KeyCode = Keys.Space AndAlso suffixAktif Then
            e.SuppressKeyPress = True
            If txtCallsign.Text.Length > 0 Then LompatKeAwal()
        End If
    End Sub

    ' Klik label SFX untuk toggle mode Suffix (opsional).
    Private Sub lblSuffix_Click(sender As Object, e As EventArgs)
        ' Toggling also clears the jump flag and puts the caret at the end, so the current text is
        ' treated as a fresh start in the new mode.
        suffixAktif = Not suffixAktif
        TampilkanSuffix()
        If suffixAktif Then
            SetStatus("Mode Suffix ON: ketik suffix dulu (mis. SYRENIX), kursor otomatis pindah ke depan untuk prefix. Spasi = pindah manual.")
        Else
            SetStatus("Mode Suffix OFF: pengetikan callsign normal.")
        End If
        suffixSudahLompat = False
        txtCallsign.Focus()
        txtCallsign.SelectionStart = txtCallsign.Text.Length
    End Sub

    ''' <summary>
    ''' Sets only the label's colours and text, so the SFX state is seen at a glance. suffixAktif
    ''' itself is changed elsewhere.
    ''' </summary>
    Private Sub TampilkanSuffix()
        If suffixAktif Then
            lblSuffix.Text = "SFX ON"
            lblSuffix.BackColor = Color.FromArgb(230, 126, 34)
            lblSuffix.ForeColor = Color.White
        Else
            lblSuffix.Text = "SFX OFF"
            lblSuffix.BackColor = Color.FromArgb(214, 219, 223)
            lblSuffix.ForeColor = Color.FromArgb(90, 90, 90)
        End If
    End Sub

    ' Cek apakah callsign sudah pernah tercatat di kegiatan aktif.
    Private Sub CekRiwayatCallsign(callsign As String)
        ' Calls shorter than 3 characters are not looked up, which matches the 3-character
        ' threshold for the callbook timer.
        If callsign.Length < 3 Then
            lblRiwayat.Text = ""
            Return
        End If
        ' A count of 0 clears the label. Otherwise the most recent details are fetched in a second
        ' query.
        Dim jumlah = Database.HitungRiwayatCallsign(callsign)
        If jumlah = 0 Then
            lblRiwayat.Text = ""
            Return
        End If
        ' Ambil detail QSO terakhir untuk ditampilkan singkat.
        Dim dt = Database.AmbilRiwayatCallsign(callsign, 1)
        If dt.Rows.Count > 0 Then
            Dim r = dt.Rows(0)
            ' Ambil hanya bagian tanggal (tanpa jam) -- kolom TanggalUTC
            ' di database sekarang berisi "yyyy-MM-dd" secara konsisten.
            Dim tgl As String = Convert.ToString(r("TanggalUTC"))
            Dim tanggal As DateTime
            ' A stored "yyyy-MM-dd" value is shown as "dd/MM". If the text does not parse, it is
            ' shown unchanged.
            If DateTime.TryParse(tgl, tanggal) Then tgl = tanggal.ToString("dd/MM")
            lblRiwayat.Text = "🔁 DUPE " & Convert.ToString(r("Band")) & " " & _
                              Convert.ToString(r("Mode")) & " (" & tgl & ")" & _
                              " • " & jumlah & "x QSO"
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped first so it fires once per pause. The text is read again at tick time,
    ''' so it reflects any keystrokes made during the wait.
    ''' </summary>
    Private Async Sub tmrCariCallsign_Tick(sender As Object, e As EventArgs)
        tmrCariCallsign.Stop()
        Dim callsign As String = txtCallsign.Text.Trim()

        ' Cek riwayat callsign dulu (dupe checking).
        CekRiwayatCallsign(callsign)

        ' Lanjut ke pencarian callbook.
        Await LakukanPencarianCallsign(callsign)
    End Sub

    '**************************************'
    '*  AUTO-FREKUENSI SAAT BAND/MODE BERUBAH
    '**************************************'
    Private Sub PerbaruiFrekuensiOtomatis(sender As Object, e As EventArgs)
        ' While the form is being filled by code, for example when loading a QSO to edit or when
        ' syncing from the radio, the stored or received frequency must not be replaced by a table
        ' value.
        If sedangIsiOtomatis Then Exit Sub
        ' The key joins band and mode. For example, band 40M with mode SSB gives "40M|SSB", which
        ' fills "7.130".
        Dim kunci As String = cboBand.Text & "|" & cboMode.Text
        If frekuensiUmum.ContainsKey(kunci) Then
            txtFreq.Text = frekuensiUmum(kunci)
        Else
            ' Untuk mode yang belum terdaftar, coba pakai FT8 band yang sama.
            Dim kuncicadangan As String = cboBand.Text & "|FT8"
            ' A mode with no table entry falls back to the FT8 value on the same band. For
            ' example, 30M with FM finds no "30M|FM" and uses "30M|FT8", which is "10.136".
            If frekuensiUmum.ContainsKey(kuncicadangan) Then txtFreq.Text = frekuensiUmum(kuncicadangan)
        End If
        ' Kirim frekuensi dan mode ke radio.
        KirimFormKeRadio(True)
    End Sub

    ''' <summary>
    ''' The order matters: the database is initialised, an activity is chosen, and only then are the
    ''' grid, statistics, connection checks and radio set up for that activity. Any exception on the
    ''' way is reported as a database setup failure.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs)
        Try
            Database.InitializeDatabase()

            ' Pilih kegiatan terlebih dahulu sebelum halaman logging dibuka.
            PilihKegiatan()
            ' Cancelling the activity dialog at startup leaves kegiatanId at -1, and the window
            ' closes instead of opening with no activity.
            If kegiatanId = -1 Then
                Me.Close() : Return
            End If

            SetWaktuSekarang()
            ' Called directly because the default band and mode were chosen before the handlers
            ' existed. With 40M and SSB this fills 7.130, and the radio is not open yet, so
            ' nothing is sent.
            PerbaruiFrekuensiOtomatis(Nothing, Nothing)
            txtRSTSent.Text = "59"
            txtRSTRcvd.Text = "59"
            MuatDaftarLog()
            PerbaruiStatistik()
            SetStatus("Siap.")
            ' The connection label is refreshed every 15 seconds, and the direct call below shows
            ' a first result without waiting for the first tick.
            timerKoneksi.Interval = 15000
            AddHandler timerKoneksi.Tick, AddressOf PeriksaKoneksi
            timerKoneksi.Start()
            PeriksaKoneksi(Nothing, Nothing)

            ' Indikator radio CAT: tampilkan status, sambung sendiri kalau di-setting.
            TampilkanStatusRadio()
            ' Auto-connect runs silently with tampilkanError False, so a port that fails to open
            ' only updates the status bar and shows no dialog at startup.
            If pengaturanRadio.AutoConnect AndAlso Not String.IsNullOrEmpty(pengaturanRadio.PortName) Then
                HubungkanRadio(False)
            End If
        Catch ex As Exception
            MessageBox.Show("Gagal menyiapkan database: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Every activity field is updated only when Form3 closes with OK. Cancelling from the header
    ''' button keeps the current activity and its log.
    ''' </summary>
    Private Sub PilihKegiatan()
        Using f As New Form3()
            IkonSyrenix.Pasang(f)
            If f.ShowDialog(Me) = DialogResult.OK Then
                kegiatanId = f.KegiatanTerpilihId
                kegiatanNama = f.KegiatanTerpilihNama
                kegiatanCallsignStasiun = f.KegiatanTerpilihCallsignStasiun
                kegiatanCallsignOperator = f.KegiatanTerpilihCallsignOperator
                kegiatanGrid = f.KegiatanTerpilihGrid

                ' Perbarui tampilan nama kegiatan + info callsign di header.
                lblKegiatanNama.Text = kegiatanNama
                tipForm.SetToolTip(lblKegiatanNama, kegiatanNama)
                lblKegiatanInfo.Text = "Stasiun: " & kegiatanCallsignStasiun & _
                                        "    ·    Operator: " & kegiatanCallsignOperator & _
                                        "    ·    Grid: " & kegiatanGrid


                ' Hanya muat ulang daftar log & statistik kalau form sudah selesai dibuat
                ' (dipanggil dari tombol "Ganti Kegiatan"). Saat dipanggil dari Form1_Load,
                ' handle form belum ada dan MuatDaftarLog sudah dipanggil setelah ini di Load.
                If Me.IsHandleCreated Then
                    ' When called from the header button, the grid and counters are reloaded for
                    ' the new activity.
                    MuatDaftarLog()
                    PerbaruiStatistik()
                    SetStatus("Kegiatan aktif: " & kegiatanNama)
                End If
            End If
        End Using
    End Sub

    '**************************************'
    '*  HEADER BAR: nama kegiatan (kiri) +
    '*  jam lokal/UTC + tombol ganti kegiatan/keluar (kanan)
    '**************************************'
    Private Sub btnKeluar_Click(sender As Object, e As EventArgs)
        If MessageBox.Show("Keluar dari SYRENIX Logger?", "Keluar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Me.Close()
        End If
    End Sub

    Private Sub btnGantiKegiatan_Click(sender As Object, e As EventArgs)
        PilihKegiatan()
    End Sub

    Private Sub tmrJamUtc_Tick(sender As Object, e As EventArgs)
        PerbaruiJam()
    End Sub

    ' Nama zona waktu lokal berdasarkan offset dari UTC (untuk Indonesia biasanya WIB/WITA/WIT).
    Private Function NamaZonaLokal() As String
        ' The offset is compared against whole hours only. +7, +8 and +9 get their zone names, and
        ' any other offset, including half-hour ones, shows "LOKAL".
        Dim offset = TimeZoneInfo.Local.GetUtcOffset(DateTime.Now).TotalHours
        If offset = 7 Then Return "WIB"
        If offset = 8 Then Return "WITA"
        If offset = 9 Then Return "WIT"
        Return "LOKAL"
    End Function

    ''' <summary>
    ''' Called every second. The clock labels auto-size, so their widths can change and the header
    ''' positions are recomputed each time.
    ''' </summary>
    Private Sub PerbaruiJam()
        lblJamUtc.Text = "UTC " & DateTime.UtcNow.ToString("HH:mm:ss")
        lblJamLokal.Text = NamaZonaLokal() & " " & DateTime.Now.ToString("HH:mm:ss")
        AturPosisiJam()
    End Sub

    ' Susun elemen kanan header dari kanan ke kiri agar selalu rapi:
    ' tombol keluar, tombol ganti kegiatan, jam lokal, jam UTC, lalu logo radio.
    Private Sub AturPosisiJam()
        ' Returns early if the header panel is not yet the parent. Otherwise it lays out from the
        ' right: with a 1000 pixel header and a 32 pixel exit button, the button sits at 1000 - 12
        ' - 32 = 956.
        Dim hdr As Control = btnGantiKegiatan.Parent
        If hdr Is Nothing Then Return
        Dim h As Integer = hdr.ClientSize.Height
        ' Tombol KELUAR di kanan paling.
        Dim xKeluar As Integer = hdr.ClientSize.Width - 12 - btnKeluar.Width
        btnKeluar.Left = xKeluar
        ' Tombol GANTI KEGIATAN (kiri tombol KELUAR).
        Dim xGanti As Integer = xKeluar - 8 - btnGantiKegiatan.Width
        btnGantiKegiatan.Left = xGanti
        ' Jam lokal (kiri tombol GANTI KEGIATAN).
        lblJamLokal.Left = xGanti - 14 - lblJamLokal.Width
        lblJamLokal.Top = (h - lblJamLokal.Height) \ 2
        ' Jam UTC di kiri jam lokal.
        lblJamUtc.Left = lblJamLokal.Left - 14 - lblJamUtc.Width
        lblJamUtc.Top = lblJamLokal.Top
        ' Logo Radio di-center vertikal di header.
        picRoda.Left = lblJamUtc.Left - 6 - picRoda.Width
        picRoda.Top = (h - picRoda.Height) \ 2
        ' Nama kegiatan dan info mengisi ruang dari kiri hingga logo radio.
        lblKegiatanNama.Width = Math.Max(100, picRoda.Left - 12 - lblKegiatanNama.Left)
        lblKegiatanInfo.Width = Math.Max(100, picRoda.Left - 12 - lblKegiatanInfo.Left)
    End Sub

    ''' <summary>
    ''' At 6 degrees every 40 ms, the wheel turns 150 degrees per second.
    ''' </summary>
    Private Sub tmrRoda_Tick(sender As Object, e As EventArgs)
        ' Default: rotasi searah jarum jam. Untuk ganti arah, ubah tanda ke tambah dikurang.
        sudutRoda += 6
        ' Subtracting 360 keeps the angle between 0 and 359, so it cannot grow without limit.
        If sudutRoda >= 360 Then sudutRoda -= 360
        picRoda.Invalidate()
    End Sub

    ''' <summary>
    ''' Moving the origin to the centre, rotating, and drawing at (-cx, -cy) spins the image around
    ''' its middle. ResetTransform undoes this before the handler returns.
    ''' </summary>
    Private Sub picRoda_Paint(sender As Object, e As PaintEventArgs)
        If gambarRoda Is Nothing Then Exit Sub
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
        Dim cx As Single = picRoda.Width / 2
        Dim cy As Single = picRoda.Height / 2
        e.Graphics.TranslateTransform(cx, cy)
        e.Graphics.RotateTransform(sudutRoda)
        e.Graphics.DrawImage(gambarRoda, -cx, -cy, picRoda.Width, picRoda.Height)
        e.Graphics.ResetTransform()
    End Sub

    '**************************************'
    '*  HELPER UI: gaya tombol & baris input seragam
    '**************************************'
    Private Sub GayaTombol(btn As Button)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderColor = warnaAksen
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.MouseOverBackColor = warnaTombolHover
        btn.BackColor = warnaTombol
        btn.ForeColor = warnaTeksGelap
        btn.Cursor = Cursors.Hand
    End Sub

    ''' <summary>
    ''' Places a caption label at the given top and the control 17 pixels below it, both the same
    ''' width. This is why the entry rows start at 6, 54 and 104.
    ''' </summary>
    Private Sub TambahField(parent As Control, label As String, ctrl As Control, left As Integer, top As Integer, width As Integer)
        Dim lbl As New Label()
        lbl.Text = label : lbl.Left = left : lbl.Top = top : lbl.Width = width
        lbl.ForeColor = Color.Gray   ' Warna label tetap gray
        lbl.Font = fontLabel
        lbl.AutoSize = False : lbl.Height = 15
        parent.Controls.Add(lbl)
        ctrl.Font = fontInput : ctrl.Left = left : ctrl.Top = top + 17
        ctrl.Width = width : ctrl.Height = 24
        parent.Controls.Add(ctrl)
    End Sub

    ' Cari file logo di beberapa lokasi: folder app, parent folder.
    Private Function CariFileLogo() As String
        ' The file names are tried in this order within each folder, and the first existing file
        ' wins.
        Dim nama() As String = {"orari.png", "orari.png.png", "orari.jpg", "orari.jpeg", "orari.gif", "orari.bmp", "orari.ico", "logo.png"}
        Dim asal As String = Application.StartupPath
        ' Searches the startup folder and up to three parent folders, four folders in all, and
        ' stops early at the drive root.
        For naik As Integer = 0 To 3
            If String.IsNullOrEmpty(asal) Then Exit For
            For Each f In nama
                Dim lok = System.IO.Path.Combine(asal, f)
                If IO.File.Exists(lok) Then Return lok
            Next
            Dim induk = IO.Directory.GetParent(asal)
            If induk Is Nothing Then Exit For
            asal = induk.FullName
        Next
        Return ""
    End Function

    '**************************************'
    '*  HEADER BAR: logo (kiri) + nama kegiatan + waktu (kanan)
    '**************************************'
    Private Function SusunHeader() As Panel
        ' Builds the coloured header strip. The activity labels are placed after the optional
        ' logo, and the clocks, wheel and buttons are positioned by AturPosisiJam.
        Dim pnl As New Panel()
        pnl.Dock = DockStyle.Top
        pnl.Height = 72
        pnl.Width = LEBAR_AWAL
        pnl.BackColor = warnaAksen

        Dim pitaAtas As New Label()
        pitaAtas.Dock = DockStyle.Top : pitaAtas.Height = 3
        pitaAtas.BackColor = Color.FromArgb(21, 67, 96)
        Dim pitaBawah As New Label()
        pitaBawah.Dock = DockStyle.Bottom : pitaBawah.Height = 3
        pitaBawah.BackColor = Color.FromArgb(241, 196, 15)
        pnl.Controls.Add(pitaAtas)
        pnl.Controls.Add(pitaBawah)

        ' Cari file logo di beberapa lokasi kemungkinan.
        Dim xLabel As Integer = 14
        Dim jalurLogo As String = CariFileLogo()

        If jalurLogo <> "" Then
            Dim ikon As New PictureBox()
            ikon.Left = 12 : ikon.Width = 56 : ikon.Height = 56 : ikon.Top = 8
            ikon.SizeMode = PictureBoxSizeMode.Zoom
            ikon.BackColor = warnaAksen

            ' Baca dengan FromFile lalu clone ke Bitmap mandiri agar file
            ' tidak dikunci file handle.
            Try
                ' The picture is copied into a new Bitmap and the FromFile image is disposed,
                ' which releases the file. A read failure is stored in pesanLogo for the idle
                ' status line.
                Using imgStream = Image.FromFile(jalurLogo)
                    ikon.Image = New Bitmap(imgStream)
                End Using
                pnl.Controls.Add(ikon)
                ' The text starts after the logo only when it loaded: 12 + 56 + 12 = 80. Otherwise
                ' it starts at 14.
                xLabel = ikon.Right + 12
            Catch ex As Exception
                pesanLogo = "Logo tidak bisa dibaca (" & jalurLogo & "): " & ex.Message
            End Try
        Else
            pesanLogo = "Logo tidak tampil: file orari.png tidak ditemukan di " & Application.StartupPath
        End If

        ' Nama kegiatan - akan di-set dari PilihKegiatan().
        lblKegiatanNama.Text = "(belum dipilih)"
        lblKegiatanNama.AutoSize = False
        lblKegiatanNama.AutoEllipsis = True
        lblKegiatanNama.Font = New Font("Segoe UI", 13, FontStyle.Bold)
        lblKegiatanNama.ForeColor = Color.White
        lblKegiatanNama.TextAlign = ContentAlignment.BottomLeft
        lblKegiatanNama.Left = xLabel : lblKegiatanNama.Top = 8
        lblKegiatanNama.Width = 520 : lblKegiatanNama.Height = 30
        pnl.Controls.Add(lblKegiatanNama)

        ' Info kegiatan: callsign stasiun, operator, grid.
        lblKegiatanInfo.AutoSize = False
        lblKegiatanInfo.AutoEllipsis = True
        lblKegiatanInfo.Font = New Font("Segoe UI", 9.5, FontStyle.Regular)
        lblKegiatanInfo.ForeColor = Color.FromArgb(214, 234, 248)
        lblKegiatanInfo.TextAlign = ContentAlignment.TopLeft
        lblKegiatanInfo.Left = xLabel + 1 : lblKegiatanInfo.Top = 40
        lblKegiatanInfo.Width = 520 : lblKegiatanInfo.Height = 20
        pnl.Controls.Add(lblKegiatanInfo)

        '-- Logo radio berputar (PictureBox + Timer). --'
        Dim jalurRoda = System.IO.Path.Combine(Application.StartupPath, "roda.png")
        If System.IO.File.Exists(jalurRoda) Then
            ' Unlike the logo, this image is kept as loaded by FromFile for the life of the form,
            ' because every paint redraws it.
            gambarRoda = Image.FromFile(jalurRoda)
        End If
        ' These coordinates are only initial values. AturPosisiJam moves the wheel next to the UTC
        ' clock.
        picRoda.Left = 612 : picRoda.Top = 7 : picRoda.Width = 26 : picRoda.Height = 26
        picRoda.BackColor = warnaAksen
        picRoda.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler picRoda.Paint, AddressOf picRoda_Paint
        pnl.Controls.Add(picRoda)
        tmrRoda.Interval = 40
        AddHandler tmrRoda.Tick, AddressOf tmrRoda_Tick
        tmrRoda.Start()

        Dim fontWaktu As New Font("Consolas", 10, FontStyle.Bold)
        lblJamUtc.AutoSize = True : lblJamUtc.Font = fontWaktu
        lblJamUtc.ForeColor = Color.White
        pnl.Controls.Add(lblJamUtc)
        lblJamLokal.AutoSize = True : lblJamLokal.Font = fontWaktu
        lblJamLokal.ForeColor = Color.FromArgb(171, 235, 198)
        pnl.Controls.Add(lblJamLokal)
        ' The anchor is cleared because the Resize handler positions the wheel by hand. Anchoring
        ' as well would move it twice.
        picRoda.Anchor = AnchorStyles.None
        AddHandler pnl.Resize, Sub() AturPosisiJam()
        PerbaruiJam()
        tmrJamUtc.Interval = 1000
        AddHandler tmrJamUtc.Tick, AddressOf tmrJamUtc_Tick
        tmrJamUtc.Start()

        '-- Tombol Keluar (kanan paling) & Ganti Kegiatan --'
        btnKeluar.Text = "✕"
        btnKeluar.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        btnKeluar.Width = 32 : btnKeluar.Height = 28
        ' 988 is the initial width of 1000 minus a 12 pixel margin. AturPosisiJam recomputes this
        ' from the real header width.
        btnKeluar.Left = 988 - btnKeluar.Width : btnKeluar.Top = 22
        btnKeluar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnKeluar.FlatStyle = FlatStyle.Flat
        btnKeluar.FlatAppearance.BorderSize = 1
        btnKeluar.FlatAppearance.BorderColor = Color.White
        btnKeluar.FlatAppearance.MouseOverBackColor = Color.FromArgb(231, 76, 60)
        btnKeluar.BackColor = Color.FromArgb(192, 57, 43) : btnKeluar.ForeColor = Color.White
        btnKeluar.Cursor = Cursors.Hand : btnKeluar.TabStop = False
        pnl.Controls.Add(btnKeluar)
        AddHandler btnKeluar.Click, AddressOf btnKeluar_Click
        tipForm.SetToolTip(btnKeluar, "Keluar dari SYRENIX Logger")

        btnGantiKegiatan.Text = "📖 Ganti Kegiatan"
        btnGantiKegiatan.AutoSize = True
        btnGantiKegiatan.AutoSizeMode = AutoSizeMode.GrowAndShrink
        btnGantiKegiatan.Padding = New Padding(4, 0, 4, 0)
        btnGantiKegiatan.MinimumSize = New Size(0, 28)
        btnGantiKegiatan.Height = 28 : btnGantiKegiatan.Top = 22
        ' PreferredSize gives the auto-sized width before the button has been laid out, so its
        ' left edge can be placed right away.
        btnGantiKegiatan.Left = btnKeluar.Left - 8 - btnGantiKegiatan.PreferredSize.Width
        btnGantiKegiatan.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        GayaTombol(btnGantiKegiatan)
        btnGantiKegiatan.BackColor = Color.White
        btnGantiKegiatan.ForeColor = warnaAksen
        btnGantiKegiatan.FlatAppearance.BorderColor = Color.White
        btnGantiKegiatan.FlatAppearance.MouseOverBackColor = warnaTombol
        btnGantiKegiatan.TabStop = False
        pnl.Controls.Add(btnGantiKegiatan)
        ' Lays out the right side once, now that every header control exists. After this the
        ' Resize handler and the clock tick keep it in place.
        AturPosisiJam()
        AddHandler btnGantiKegiatan.Click, AddressOf btnGantiKegiatan_Click

        Return pnl
    End Function

    '**************************************'
    '*  INPUT AREA: form entri QSO
    '**************************************'
    Private Function SusunInput() As Panel
        ' Builds three rows of entry fields and a row of buttons. Enter in any entry field logs
        ' the QSO.
        Dim pnl As New Panel()
        pnl.Dock = DockStyle.Top : pnl.Height = 142 : pnl.Width = LEBAR_AWAL
        pnl.BackColor = warnaLatar

        Dim yBaris1 As Integer = 6
        TambahField(pnl, "CALLSIGN", txtCallsign, 12, yBaris1, 120)
        ' Upper casing here is added on top of the TextChanged cleanup, so lowercase letters never
        ' flash in the box before the handler replaces them.
        txtCallsign.CharacterCasing = CharacterCasing.Upper
        AddHandler txtCallsign.KeyDown, AddressOf txtCallsign_KeyDown

        '-- Toggle SFX (opsional, terletak di baris label CALLSIGN) --'
        ' Default OFF. Klik = toggle. Saat ON, pengetikan callsign
        ' mengikuti mode Suffix (kursor loncat ke atas suffix).
        lblSuffix.AutoSize = False
        lblSuffix.TextAlign = ContentAlignment.MiddleCenter
        lblSuffix.Font = New Font("Segoe UI", 6.75, FontStyle.Bold)
        lblSuffix.Padding = New Padding(0)
        ' Sits on the CALLSIGN caption row and is brought to the front so it is not hidden behind
        ' the caption label that TambahField added.
        lblSuffix.Left = 76 : lblSuffix.Top = yBaris1 : lblSuffix.Width = 48
        lblSuffix.Height = 16
        lblSuffix.Cursor = Cursors.Hand
        TampilkanSuffix()
        pnl.Controls.Add(lblSuffix)
        lblSuffix.BringToFront()
        AddHandler lblSuffix.Click, AddressOf lblSuffix_Click
        tipForm.SetToolTip(lblSuffix, "Mode Suffix ON: ketik suffix dulu (mis. SYRENIX), kursor otomatis" & vbCrLf & _
                                 "pindah ke depan untuk mengetik prefix (mis. YD1)." & vbCrLf & _
                                 "Untuk suffix 1-2 huruf, tekan Spasi untuk pindah ke depan.")
        btnCariCallsign.Text = "Cari"
        btnCariCallsign.Left = 136 : btnCariCallsign.Top = yBaris1 + 17
        btnCariCallsign.Width = 50 : btnCariCallsign.Height = 25
        btnCariCallsign.TabStop = False
        GayaTombol(btnCariCallsign)
        pnl.Controls.Add(btnCariCallsign)
        AddHandler btnCariCallsign.Click, AddressOf btnCariCallsign_Click

        cboBand.DropDownStyle = ComboBoxStyle.DropDownList
        cboBand.Items.AddRange(New Object() {"160M", "80M", "40M", "30M", "20M", "17M", "15M", "12M", "10M", "6M", "2M", "70CM"})
        ' Index 2 is "40M" in the list above.
        cboBand.SelectedIndex = 2
        TambahField(pnl, "BAND", cboBand, 196, yBaris1, 70)

        cboMode.DropDownStyle = ComboBoxStyle.DropDownList
        cboMode.Items.AddRange(New Object() {"FT8", "FT4", "SSB", "CW", "FM", "AM", "RTTY", "PSK31"})
        ' Index 2 is "SSB". Together with 40M this is the pair that Form1_Load turns into 7.130.
        cboMode.SelectedIndex = 2
        TambahField(pnl, "MODE", cboMode, 274, yBaris1, 70)
        TambahField(pnl, "FREQ (MHz)", txtFreq, 352, yBaris1, 80)

        dtpTanggal.Format = DateTimePickerFormat.Custom
        dtpTanggal.CustomFormat = "yyyy-MM-dd"
        TambahField(pnl, "TANGGAL UTC", dtpTanggal, 440, yBaris1, 100)
        dtpWaktu.Format = DateTimePickerFormat.Custom
        dtpWaktu.CustomFormat = "HH:mm:ss"
        ' Up-down mode lets the operator step through hours, minutes and seconds without a
        ' calendar.
        dtpWaktu.ShowUpDown = True
        TambahField(pnl, "WAKTU UTC", dtpWaktu, 548, yBaris1, 80)
        TambahField(pnl, "RST S", txtRSTSent, 636, yBaris1, 50)
        TambahField(pnl, "RST R", txtRSTRcvd, 694, yBaris1, 50)

        ' Label riwayat dupe callsign (muncul otomatis, di sebelah kanan RST R).
        lblRiwayat.Left = 756 : lblRiwayat.Top = yBaris1 + 21
        lblRiwayat.Width = 232 : lblRiwayat.Height = 20
        lblRiwayat.AutoEllipsis = True
        lblRiwayat.Font = New Font("Segoe UI", 8.5, FontStyle.Bold)
        lblRiwayat.ForeColor = Color.FromArgb(230, 126, 34)  ' oranye - terdeteksi pernah QSO
        lblRiwayat.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnl.Controls.Add(lblRiwayat)

        Dim yBaris2 As Integer = 54
        TambahField(pnl, "NAMA", txtNama, 12, yBaris2, 250)
        TambahField(pnl, "PROVINSI", txtProvinsi, 270, yBaris2, 170)
        TambahField(pnl, "CATATAN", txtCatatan, 448, yBaris2, 296)

        Dim yBaris3 As Integer = 104
        btnLogQSO.Text = "+ Log QSO"
        btnWaktuSekarang.Text = "Waktu Sekarang"
        btnBersihkan.Text = "Bersihkan"
        btnCallbook.Text = "📖 Callbook"
        btnKirimQsl.Text = "📨 Send QSL"
        ' Buttons are placed left to right with 6 pixel gaps, at 12, 138, 264, 370 and 486.
        ' xTombol ends at 602, so the offline checkbox lands at 610.
        Dim dTombol() As Button = {btnLogQSO, btnWaktuSekarang, btnBersihkan, btnCallbook, btnKirimQsl}
        Dim lebarT() As Integer = {120, 120, 100, 110, 110}
        Dim xTombol As Integer = 12
        For i As Integer = 0 To dTombol.Length - 1
            dTombol(i).Left = xTombol : dTombol(i).Top = yBaris3
            dTombol(i).Width = lebarT(i) : dTombol(i).Height = 28
            GayaTombol(dTombol(i))
            pnl.Controls.Add(dTombol(i))
            xTombol += lebarT(i) + 6
        Next
        btnLogQSO.BackColor = warnaAksen : btnLogQSO.ForeColor = Color.White
        btnLogQSO.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        AddHandler btnLogQSO.Click, AddressOf btnLogQSO_Click
        AddHandler btnWaktuSekarang.Click, Sub() SetWaktuSekarang()
        AddHandler btnBersihkan.Click, Sub() BersihkanForm()
        AddHandler btnCallbook.Click, AddressOf btnCallbook_Click
        AddHandler btnKirimQsl.Click, Sub() BukaKirimQslku()
        btnKirimQsl.BackColor = Color.FromArgb(241, 196, 15)
        btnKirimQsl.Font = New Font("Segoe UI", 9, FontStyle.Bold)

        chkModeOffline.Text = "Mode Offline (paksa)"
        chkModeOffline.Left = xTombol + 8 : chkModeOffline.Top = yBaris3 + 5
        chkModeOffline.AutoSize = True : chkModeOffline.ForeColor = warnaTeksGelap
        pnl.Controls.Add(chkModeOffline)
        AddHandler chkModeOffline.CheckedChanged, AddressOf chkModeOffline_CheckedChanged

        ' The combo boxes and date pickers are included, so Enter logs from any field.
        ' InputEnter_KeyDown suppresses the key so it has no other effect.
        For Each ctrl As Control In New Control() {txtCallsign, cboBand, txtFreq, cboMode, dtpTanggal, dtpWaktu, txtRSTSent, txtRSTRcvd, txtNama, txtProvinsi, txtCatatan}
            AddHandler ctrl.KeyDown, AddressOf InputEnter_KeyDown
        Next

        Dim garis As New Label()
        garis.Dock = DockStyle.Bottom : garis.Height = 1 : garis.BackColor = warnaTombol
        pnl.Controls.Add(garis)

        Return pnl
    End Function

    '**************************************'
    '*  FILTER & IMPOR/EKSPOR (COMPACT BAR)
    '**************************************'
    Private Function SusunFilter() As Panel
        Dim pnl As New Panel()
        pnl.Dock = DockStyle.Top : pnl.Height = 38 : pnl.Width = LEBAR_AWAL
        pnl.BackColor = warnaLatar

        ' Label "Cari:" 
        Dim lblCari As New Label()
        lblCari.Text = "Cari:" : lblCari.Left = 12 : lblCari.Top = 12
        lblCari.AutoSize = True : lblCari.ForeColor = warnaTeksGelap : pnl.Controls.Add(lblCari)

        ' TextBox pencarian (lebih kecil).
        txtCari.Left = lblCari.Left + lblCari.PreferredWidth + 8 : txtCari.Top = 8
        txtCari.Width = 150 : pnl.Controls.Add(txtCari)
        ' Every keystroke in the search box queries the database again with the current search and
        ' filter values.
        AddHandler txtCari.TextChanged, Sub() MuatDaftarLog()

        ' Label & dropdown band.
        Dim lblBand As New Label()
        lblBand.Text = "Band:" : lblBand.Left = txtCari.Left + txtCari.Width + 20 : lblBand.Top = 12
        lblBand.AutoSize = True : lblBand.ForeColor = warnaTeksGelap : pnl.Controls.Add(lblBand)

        cboFilterBand.DropDownStyle = ComboBoxStyle.DropDownList
        ' Index 0 is the "all" entry. MuatDaftarLog sends an empty filter when index 0 is
        ' selected, so this label text never reaches the query.
        cboFilterBand.Items.Add("Semua Band")
        cboFilterBand.Items.AddRange(New Object() {"160M", "80M", "40M", "30M", "20M", "17M", "15M", "12M", "10M", "6M", "2M", "70CM"})
        cboFilterBand.SelectedIndex = 0
        cboFilterBand.Left = lblBand.Left + lblBand.PreferredWidth + 10 : cboFilterBand.Top = 8
        cboFilterBand.Width = 100
        pnl.Controls.Add(cboFilterBand)
        AddHandler cboFilterBand.SelectedIndexChanged, Sub() MuatDaftarLog()

        ' Label & dropdown mode.
        Dim lblMode As New Label()
        lblMode.Text = "Mode:" : lblMode.Left = cboFilterBand.Left + cboFilterBand.Width + 20 : lblMode.Top = 12
        lblMode.AutoSize = True : lblMode.ForeColor = warnaTeksGelap : pnl.Controls.Add(lblMode)

        cboFilterMode.DropDownStyle = ComboBoxStyle.DropDownList
        cboFilterMode.Items.Add("Semua Mode")
        cboFilterMode.Items.AddRange(New Object() {"FT8", "FT4", "SSB", "CW", "FM", "AM", "RTTY", "PSK31"})
        cboFilterMode.SelectedIndex = 0
        cboFilterMode.Left = lblMode.Left + lblMode.PreferredWidth + 10 : cboFilterMode.Top = 8
        cboFilterMode.Width = 100
        pnl.Controls.Add(cboFilterMode)
        AddHandler cboFilterMode.SelectedIndexChanged, Sub() MuatDaftarLog()

        ' Tombol Import ADIF (kanan).
        btnImportAdif.Text = "↑ Import ADIF" : btnImportAdif.Width = 120 : btnImportAdif.Height = 26
        ' Right-aligned to 988 on the initial width and anchored right. The two export buttons are
        ' placed leftward from here with 6 pixel gaps.
        btnImportAdif.Left = 988 - btnImportAdif.Width : btnImportAdif.Top = 6
        btnImportAdif.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        GayaTombol(btnImportAdif) : pnl.Controls.Add(btnImportAdif)
        AddHandler btnImportAdif.Click, AddressOf btnImportAdif_Click

        ' Tombol Export ADIF (kiri Import).
        btnExportAdif.Text = "↓ Export ADIF" : btnExportAdif.Width = 120 : btnExportAdif.Height = 26
        btnExportAdif.Left = btnImportAdif.Left - 6 - btnExportAdif.Width : btnExportAdif.Top = 6
        btnExportAdif.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        GayaTombol(btnExportAdif) : pnl.Controls.Add(btnExportAdif)
        AddHandler btnExportAdif.Click, AddressOf btnExportAdif_Click

        ' Tombol Export Cabrillo (kiri Export ADIF).
        btnExportCabrillo.Text = "↓ Export Cabrillo" : btnExportCabrillo.Width = 130 : btnExportCabrillo.Height = 26
        btnExportCabrillo.Left = btnExportAdif.Left - 6 - btnExportCabrillo.Width : btnExportCabrillo.Top = 6
        btnExportCabrillo.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        GayaTombol(btnExportCabrillo) : pnl.Controls.Add(btnExportCabrillo)
        AddHandler btnExportCabrillo.Click, AddressOf btnExportCabrillo_Click

        Return pnl
    End Function

    '**************************************'
    '*  GRID: tabel log hasil QSO
    '**************************************'
    Private Function SusunGrid() As Panel
        Dim pnl As New Panel()
        ' Fills the space left between the top panels and the status bar. The padding keeps the
        ' grid 12 pixels from each side.
        pnl.Dock = DockStyle.Fill
        pnl.Padding = New Padding(12, 0, 12, 8)
        pnl.BackColor = warnaLatar

        dgvLog.Dock = DockStyle.Fill
        ' The grid is read-only. Edits go through the entry form and EditQsoTerpilih, and deletes
        ' through the context menu.
        dgvLog.ReadOnly = True
        dgvLog.AllowUserToAddRows = False
        dgvLog.AllowUserToDeleteRows = False
        dgvLog.AllowUserToResizeRows = False
        dgvLog.MultiSelect = False
        dgvLog.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvLog.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvLog.RowHeadersVisible = False
        dgvLog.BackgroundColor = warnaKotak
        dgvLog.BorderStyle = BorderStyle.FixedSingle
        dgvLog.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgvLog.GridColor = Color.FromArgb(214, 234, 248)

        dgvLog.EnableHeadersVisualStyles = False
        dgvLog.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        dgvLog.ColumnHeadersDefaultCellStyle.BackColor = warnaAksen
        dgvLog.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgvLog.ColumnHeadersDefaultCellStyle.SelectionBackColor = warnaAksen
        dgvLog.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        dgvLog.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
        dgvLog.ColumnHeadersDefaultCellStyle.Padding = New Padding(4, 0, 0, 0)
        dgvLog.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgvLog.ColumnHeadersHeight = 30

        dgvLog.RowTemplate.Height = 24

        dgvLog.DefaultCellStyle.Padding = New Padding(4, 0, 2, 0)
        dgvLog.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        dgvLog.DefaultCellStyle.ForeColor = warnaTeksGelap
        dgvLog.DefaultCellStyle.SelectionBackColor = warnaTombolHover
        dgvLog.DefaultCellStyle.SelectionForeColor = warnaTeksGelap
        dgvLog.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 250, 254)

        ' DoubleBuffered is a non-public property of DataGridView, so it is set through reflection
        ' to reduce flicker. If it cannot be found, this step is skipped.
        Dim propDb = GetType(DataGridView).GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If propDb IsNot Nothing Then propDb.SetValue(dgvLog, True, Nothing)

        pnl.Controls.Add(dgvLog)

        ' Each menu item acts on the row selected in the grid. dgvLog_CellMouseDown makes sure a
        ' right-click selects its row first.
        Dim menuKonteks As New ContextMenuStrip()

        ' Edit QSO ini (double click atau klik kanan).
        Dim menuEditQso As New ToolStripMenuItem("✏ Edit QSO ini")
        AddHandler menuEditQso.Click, AddressOf EditQsoTerpilih
        menuKonteks.Items.Add(menuEditQso)

        Dim menuHapusQso As New ToolStripMenuItem("Hapus QSO ini")
        AddHandler menuHapusQso.Click, AddressOf HapusQsoTerpilih
        menuKonteks.Items.Add(menuHapusQso)

        menuKonteks.Items.Add(New ToolStripSeparator())

        ' Menu Hapus Semua.
        Dim menuHapusSemua As New ToolStripMenuItem("Hapus SEMUA QSO di kegiatan ini...")
        menuHapusSemua.ForeColor = Color.FromArgb(192, 57, 43)
        AddHandler menuHapusSemua.Click, AddressOf btnHapusSemua_Click
        menuKonteks.Items.Add(menuHapusSemua)

        menuKonteks.Items.Add(New ToolStripSeparator())

        ' Menu Kirim QSL Card (per QSO, klik kanan grid).
        Dim menuKirimQslQso As New ToolStripMenuItem("📨 Kirim QSL Card QSO ini ke QSLku")
        AddHandler menuKirimQslQso.Click, Sub() BukaKirimQslku()
        menuKonteks.Items.Add(menuKirimQslQso)

        dgvLog.ContextMenuStrip = menuKonteks

        AddHandler dgvLog.CellMouseDown, AddressOf dgvLog_CellMouseDown

        ' Double-click baris grid = langsung masuk mode Edit QSO.
        AddHandler dgvLog.CellDoubleClick, Sub(s, ev) If ev.RowIndex >= 0 Then EditQsoTerpilih(s, EventArgs.Empty)

        Return pnl
    End Function

    '**************************************'
    '*  KLIK KANAN PADA GRID: PILIH BARIS YANG DIKLIK BARU TAMPILKAN MENU (seperti Excel)
    '**************************************'
    Private Sub dgvLog_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Only right-clicks on data rows change the selection. A right-click on the header row,
        ' index -1, leaves the previous selection for the menu to use.
        If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 Then
            dgvLog.ClearSelection()
            dgvLog.Rows(e.RowIndex).Selected = True
            If e.ColumnIndex >= 0 Then dgvLog.CurrentCell = dgvLog.Rows(e.RowIndex).Cells(e.ColumnIndex)
        End If
    End Sub

    '**************************************'
    '*  STATUS BAR: statistik kegiatan
    '**************************************'
    Private Sub SusunStatusBar()
        ' The Spring label takes all free width between the connection indicator and the counters
        ' on the right.
        statusBar.BackColor = Color.White
        statusBar.Font = New Font("Segoe UI", 9)
        statusBar.SizingGrip = True

        lblKoneksi.Text = "● Mengecek..."
        lblKoneksi.ForeColor = Color.Gray
        lblKoneksi.Font = New Font("Segoe UI", 9, FontStyle.Bold)

        lblStatus.Text = "Siap."
        lblStatus.Spring = True : lblStatus.TextAlign = ContentAlignment.MiddleLeft
        lblStatus.ForeColor = Color.DimGray
        ' Gives the counters and footer an etched left border and padding so they read as separate
        ' cells.
        For Each p In {lblTotalQsoNilai, lblCallsignUnikNilai, lblBandUnikNilai, lblFooter}
            p.BorderSides = ToolStripStatusLabelBorderSides.Left
            p.BorderStyle = Border3DStyle.Etched
            p.Padding = New Padding(6, 0, 6, 0)
        Next

        lblTotalQsoNilai.Text = "QSO: 0"
        lblTotalQsoNilai.ForeColor = warnaAksen
        lblTotalQsoNilai.Font = New Font("Segoe UI", 9, FontStyle.Bold)

        lblCallsignUnikNilai.Text = "Callsign: 0"
        lblCallsignUnikNilai.ForeColor = warnaTeksGelap
        lblBandUnikNilai.Text = "Band: 0"
        lblBandUnikNilai.ForeColor = warnaTeksGelap

        lblFooter.Text = "SYRENIX Logger V1.6 by EVVOVEL ixsanix"
        lblFooter.ForeColor = warnaAksen
        lblFooter.Font = New Font("Segoe UI", 8, FontStyle.Italic)

        statusBar.Items.AddRange(New ToolStripItem() {lblKoneksi, lblStatus, lblTotalQsoNilai, lblCallsignUnikNilai, lblBandUnikNilai, lblFooter})
    End Sub

    '**************************************'
    '*  AREA FORM INPUT
    '**************************************'
    Private Sub SetWaktuSekarang()
        ' Both pickers take the same UTC instant. One displays only the date part and the other
        ' only the time part.
        Dim waktuSekarang As DateTime = DateTime.UtcNow
        dtpTanggal.Value = waktuSekarang
        dtpWaktu.Value = waktuSekarang
    End Sub

    ' Kosongkan field entri; mode kembali menjadi TAMBAH (bukan EDIT).
    Private Sub BersihkanForm()
        ' Clears the per-contact fields and leaves edit mode. Band, mode and frequency are kept,
        ' so the next contact stays on the same setting.
        txtCallsign.Clear()
        txtNama.Clear() : txtProvinsi.Clear() : txtCatatan.Clear()
        txtRSTSent.Text = "59" : txtRSTRcvd.Text = "59"
        lblRiwayat.Text = ""
        SetWaktuSekarang()
        idSedangDiedit = -1
        btnLogQSO.Text = "+ Log QSO"
        btnLogQSO.BackColor = warnaAksen
        txtCallsign.Focus()
        SetStatus("Form dibersihkan.")
    End Sub

    '**************************************'
    '*  EDIT QSO TERPILIH DI GRID
    '*  Menarik isi baris terpilih ke form input, lalu mengubah
    '*  tombol LOG QSO menjadi tombol UPDATE QSO.
    '**************************************'
    Private Sub EditQsoTerpilih(sender As Object, e As EventArgs)
        ' Works from the selected grid row. Double-click and the context menu both come here.
        If dgvLog.SelectedRows.Count = 0 Then
            MessageBox.Show("Pilih dulu QSO yang mau diedit dari tabel.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Id is hidden in the grid but still bound, so its value can be read.
        Dim id As Integer = Convert.ToInt32(dgvLog.SelectedRows(0).Cells("Id").Value)
        Dim r = Database.AmbilSatuQSO(id)
        ' If the record is no longer in the database, the method returns before changing the form
        ' or entering edit mode.
        If r Is Nothing Then Exit Sub

        ' Set before any field changes, so BolehSinkronDariRadio and KirimFormKeRadio both stop
        ' radio traffic while the old record is shown.
        idSedangDiedit = id
        ' Band and mode are set inside this flag so their change handlers do not replace the
        ' stored frequency with a table value or send it to the radio. The lookup that the
        ' callsign's TextChanged schedules is stopped so it cannot replace the stored name and
        ' province.
        sedangIsiOtomatis = True
        Try
            txtCallsign.Text = Convert.ToString(r("Callsign"))
            tmrCariCallsign.Stop()
            cboBand.Text = Convert.ToString(r("Band"))
            cboMode.Text = Convert.ToString(r("Mode"))
            txtFreq.Text = Convert.ToString(r("Freq"))
        Finally
            sedangIsiOtomatis = False
        End Try

        Dim tgl As DateTime
        ' If the stored text does not parse, the picker keeps its previous value instead of
        ' failing.
        If DateTime.TryParse(Convert.ToString(r("TanggalUTC")), tgl) Then dtpTanggal.Value = tgl
        Dim waktu As DateTime
        If DateTime.TryParse(Convert.ToString(r("WaktuUTC")), waktu) Then dtpWaktu.Value = waktu
        txtRSTSent.Text = Convert.ToString(r("RSTSent"))
        txtRSTRcvd.Text = Convert.ToString(r("RSTRcvd"))
        txtNama.Text = Convert.ToString(r("Nama"))
        txtProvinsi.Text = Convert.ToString(r("Provinsi"))
        txtCatatan.Text = Convert.ToString(r("Catatan"))

        btnLogQSO.Text = "💾 Update QSO"
        btnLogQSO.BackColor = Color.FromArgb(230, 126, 34)
        SetStatus("Mode edit: ubah data lalu klik ""Update QSO"" (atau ""Bersihkan"" untuk batal).")
        txtCallsign.Focus()
    End Sub

    ''' <summary>
    ''' The manual search uses the box text as it is, skipping the 3-character minimum and the
    ''' suffix-mode check that the typing path applies.
    ''' </summary>
    Private Async Sub btnCariCallsign_Click(sender As Object, e As EventArgs)
        Await LakukanPencarianCallsign(txtCallsign.Text)
    End Sub

    '**************************************'
    '*  PENCARIAN CALLBOOK:
    '*  1. Cari di database Callbook lokal dulu (instan).
    '*  2. Jika tidak ada dan koneksi tersedia, cari online.
    '*  3. Hasil disimpan ke callbook lokal untuk pencarian berikutnya.
    '*
    '*  Dipanggil saat:
    '*  - Operator klik tombol "Cari" (manual)
    '*  - Otomatis saat callsign diketik (dengan delay 400ms)
    '**************************************'
    Private Async Function LakukanPencarianCallsign(callsign As String) As Task
        ' Local callbook first, then the online service only when not forced offline and a ping
        ' succeeds. An online hit is saved locally, so the next lookup of the same call needs no
        ' network.
        Dim callsignBersih As String = callsign.Trim()
        ' Blank input returns at once, with no lookup and no status change.
        If callsignBersih = "" Then Exit Function

        ' LANGKAH 1: Cari di database callbook lokal (instan, tanpa internet).
        If CariDiCallbookLokal(callsignBersih) Then Exit Function

        ' LANGKAH 2: Tidak ditemukan di DB lokal - coba online jika ada koneksi.
        If chkModeOffline.Checked OrElse Not Await KoneksiTersedia(4000) Then
            Exit Function
        End If

        ' The ping here waits up to 4000 ms, longer than the 2000 ms used by the periodic check.
        SetStatus("Mencari " & callsignBersih.ToUpper() & " di HamQTH...")
        Dim q = Await CallsignLookup.CariCallsignAsync(callsignBersih)
        If q.Ditemukan Then
            ' Name and province are overwritten only on a hit. On a miss, whatever the operator
            ' typed stays in place.
            txtNama.Text = q.Nama
            txtProvinsi.Text = q.Provinsi

            ' Simpan hasil ke callbook lokal agar tersedia offline di masa depan.
            Database.SimpanCallbook(q.Callsign, q.Nama, q.Provinsi, "")
            SetStatus("Ditemukan: " & q.Nama & ". Data disimpan ke Callbook lokal.")
            Exit Function
        End If

        ' Tidak ditemukan di kedua sumber. Lanjutkan input manual.
        SetStatus("Callsign " & callsignBersih.ToUpper() & " tidak ditemukan. Lanjutkan input manual.")
    End Function

    ' Cari callsign di database callbook lokal.
    ' Mengembalikan True jika ditemukan dan form sudah diisi.
    Private Function CariDiCallbookLokal(callsign As String) As Boolean
        ' Fills the name and province only on a hit. The miss message set here may be replaced by
        ' the online search messages that follow.
        Dim r = Database.CariCallbook(callsign)
        If r IsNot Nothing Then
            txtNama.Text = Convert.ToString(r("Nama"))
            txtProvinsi.Text = Convert.ToString(r("Provinsi"))
            SetStatus("Ditemukan di Callbook lokal: " & Convert.ToString(r("Nama")))
            Return True
        End If
        SetStatus("Callsign " & callsign & " tidak ditemukan di Callbook lokal.")
        Return False
    End Function

    Private Sub btnCallbook_Click(sender As Object, e As EventArgs)
        Using frm As New Form2()
            IkonSyrenix.Pasang(frm)
            frm.ShowDialog(Me)
        End Using
    End Sub

    '**************************************'
    '*  NAVIGASI & FUNGSI LAINNYA
    '**************************************'
    Private Sub chkModeOffline_CheckedChanged(sender As Object, e As EventArgs)
        ' Checking the box stops the periodic ping and shows orange. Unchecking restarts the timer
        ' and checks once immediately.
        If chkModeOffline.Checked Then
            timerKoneksi.Stop() : lblKoneksi.Text = "● Offline (paksa)" : lblKoneksi.ForeColor = Color.FromArgb(230, 126, 34)
        Else
            timerKoneksi.Start() : PeriksaKoneksi(Nothing, Nothing)
        End If
    End Sub

    Private Async Sub PeriksaKoneksi(sender As Object, e As EventArgs)
        ' Ignored while forced offline, so a call that still arrives does not replace the orange
        ' forced-offline label.
        If chkModeOffline.Checked Then Exit Sub
        If Await KoneksiTersedia(2000) Then
            lblKoneksi.Text = "● Online" : lblKoneksi.ForeColor = Color.FromArgb(39, 174, 96)
        Else
            lblKoneksi.Text = "● Offline" : lblKoneksi.ForeColor = Color.FromArgb(231, 76, 60)
        End If
    End Sub

    ' Ping ke host dari App.config (HostKoneksi); gagal apa pun dianggap tidak ada koneksi.
    Private Async Function KoneksiTersedia(timeoutMs As Integer) As Task(Of Boolean)
        ' Pings the host set under the HostKoneksi key in the application settings. Any exception,
        ' including a missing key or DNS failure, is caught and counted as no connection.
        Try
            Using ping As New System.Net.NetworkInformation.Ping()
                Dim balasan = Await ping.SendPingAsync(Configuration.ConfigurationManager.AppSettings("HostKoneksi"), timeoutMs)
                Return balasan.Status = System.Net.NetworkInformation.IPStatus.Success
            End Using
        Catch
            Return False
        End Try
    End Function

    ' Enter di kolom input = langsung log QSO (seperti banyak logger contest).
    Private Sub InputEnter_KeyDown(sender As Object, e As KeyEventArgs)
        ' Runs the same code as clicking the log button, so validation, the duplicate prompt and
        ' edit mode all apply.
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            btnLogQSO_Click(sender, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Has two paths. In edit mode it updates the record without a duplicate check. Otherwise it
    ''' checks for a duplicate, asks, and inserts. Both paths reload the grid and statistics and
    ''' then clear the form.
    ''' </summary>
    Private Sub btnLogQSO_Click(sender As Object, e As EventArgs)
        If kegiatanId = -1 Then
            MessageBox.Show("Belum ada kegiatan aktif. Pilih kegiatan dulu lewat tombol ""Ganti Kegiatan"".", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If String.IsNullOrWhiteSpace(txtCallsign.Text) Then
            MessageBox.Show("Callsign wajib diisi.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCallsign.Focus()
            Return
        End If

        ' This normalised call and the date string are used for the duplicate check and the
        ' update. The insert below recomputes the same values from the controls.
        Dim callsign As String = txtCallsign.Text.Trim().ToUpper()
        ' The date is stored as "yyyy-MM-dd", the format CekRiwayatCallsign expects and that sorts
        ' correctly as text.
        Dim tanggalStr As String = dtpTanggal.Value.ToString("yyyy-MM-dd")

        ' Mode edit -> update record lama, bukan insert baru.
        If idSedangDiedit <> -1 Then
            ' Updates the record whose id was saved when editing began. The activity id is not
            ' passed here.
            Try
                Database.UpdateQSO(idSedangDiedit, callsign, cboBand.Text, txtFreq.Text.Trim(), cboMode.Text, tanggalStr,
                    dtpWaktu.Value.ToString("HH:mm:ss"), txtRSTSent.Text.Trim(), txtRSTRcvd.Text.Trim(),
                    txtNama.Text.Trim(), txtProvinsi.Text.Trim(), txtCatatan.Text.Trim())

                MuatDaftarLog()
                PerbaruiStatistik()
                ' Clearing the form also sets idSedangDiedit back to -1, so the next Enter adds a
                ' new QSO.
                BersihkanForm()
                SetStatus("QSO berhasil diperbarui.")
            Catch ex As Exception
                MessageBox.Show("Gagal memperbarui QSO: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            Return
        End If

        ' Mode tambah baru -> cek duplikat sebelum simpan.
        Dim dupe = Database.CekDuplikatQSO(kegiatanId, callsign, cboBand.Text, cboMode.Text, tanggalStr)
        ' A duplicate means the same activity, call, band, mode and date, regardless of time.
        ' Working the same call on 40M SSB again that day triggers the prompt, while working it on
        ' 20M does not.
        If dupe IsNot Nothing Then
            Dim ikutLanjut = MessageBox.Show( _
                "QSO dengan " & callsign & " di band " & cboBand.Text & " mode " & cboMode.Text & _
                " pada tanggal " & tanggalStr & " SUDAH dicatat sebelumnya (jam " & _
                Convert.ToString(dupe("WaktuUTC")) & " UTC) di kegiatan ini." & vbCrLf & vbCrLf & _
                "Tetap simpan ini sebagai QSO baru (duplikat)?", _
                "QSO Duplikat Terdeteksi", _
                MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            ' Only No cancels. Yes saves another record for the same pair.
            If ikutLanjut = DialogResult.No Then
                SetStatus("Penyimpanan dibatalkan (duplikat).")
                Return
            End If
        End If

        Try
            ' On success the form is cleared and the grid reloads. On failure the fields are kept
            ' so the entry can be tried again.
            Database.TambahQSO(kegiatanId, txtCallsign.Text.Trim().ToUpper(), cboBand.Text, txtFreq.Text.Trim(), cboMode.Text,
                dtpTanggal.Value.ToString("yyyy-MM-dd"), dtpWaktu.Value.ToString("HH:mm:ss"),
                txtRSTSent.Text.Trim(), txtRSTRcvd.Text.Trim(), txtNama.Text.Trim(), txtProvinsi.Text.Trim(), txtCatatan.Text.Trim())

            MuatDaftarLog()
            PerbaruiStatistik()
            BersihkanForm()
            SetStatus("QSO berhasil disimpan.")
        Catch ex As Exception
            MessageBox.Show("Gagal menyimpan QSO: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every QSO of the active activity after one warning. Callbook entries and other
    ''' activities are not touched.
    ''' </summary>
    Private Sub btnHapusSemua_Click(sender As Object, e As EventArgs)
        If kegiatanId = -1 Then Exit Sub
        Dim konfirmasi = MessageBox.Show("Yakin mau hapus SEMUA data QSO pada kegiatan """ & kegiatanNama & """? " & _
                                         "(QSO di kegiatan lain tidak akan terpengaruh.) " & _
                                         "Tindakan ini tidak bisa dibatalkan.", "Konfirmasi", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        If konfirmasi = DialogResult.Yes Then
            Database.HapusSemuaQSO(kegiatanId)
            MuatDaftarLog()
            PerbaruiStatistik()
            SetStatus("Semua data QSO pada kegiatan ini telah dihapus.")
        End If
    End Sub

    ''' <summary>
    ''' Deletes the record behind the selected row by its hidden Id, and does nothing when no row is
    ''' selected.
    ''' </summary>
    Private Sub HapusQsoTerpilih(sender As Object, e As EventArgs)
        If dgvLog.SelectedRows.Count = 0 Then Exit Sub
        Dim id As Integer = Convert.ToInt32(dgvLog.SelectedRows(0).Cells("Id").Value)
        Dim konfirmasi = MessageBox.Show("Hapus QSO ini?", "Konfirmasi", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If konfirmasi = DialogResult.Yes Then
            Database.HapusQSO(id)
            MuatDaftarLog()
            PerbaruiStatistik()
            SetStatus("QSO dihapus.")
        End If
    End Sub

    '******************************************
    '* Export ADIF (file .adi)
    '******************************************
    Private Sub btnExportAdif_Click(sender As Object, e As EventArgs)
        ' Exports every QSO of the activity. The empty search, band and mode arguments mean the
        ' grid's current filters do not apply.
        If kegiatanId = -1 Then Exit Sub

        Dim dt = Database.AmbilSemuaQSO(kegiatanId, "", "", "")
        If dt.Rows.Count = 0 Then
            MessageBox.Show("Belum ada data QSO untuk diekspor pada kegiatan ini.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Using sd As New SaveFileDialog()
            sd.Filter = "ADIF File (*.adi)|*.adi|Semua File (*.*)|*.*"
            ' Nama file standar: Callsign_TanggalHariIni.adi
            Dim csBersih As String = System.Text.RegularExpressions.Regex.Replace(kegiatanCallsignStasiun.ToUpper(), "[^A-Z0-9]", "")
            ' The station call is cleaned for use as a file name, for example "YD1/P" becomes
            ' "YD1P". If nothing is left, "SYRENIX" is used.
            If csBersih = "" Then csBersih = "SYRENIX"
            ' The suggested file name uses the current UTC date, not the dates of the QSOs.
            sd.FileName = csBersih & "_" & DateTime.UtcNow.ToString("yyyy-MM-dd") & ".adi"
            If sd.ShowDialog() = DialogResult.OK Then
                Dim jumlah As Integer
                Try
                    ' The file is written inside the Try, so a disk or permission error is shown
                    ' in a message box.
                    jumlah = TulisAdif(dt, sd.FileName)
                    SetStatus(jumlah & " QSO berhasil diekspor.")
                    MessageBox.Show(jumlah & " QSO berhasil diekspor ke:" & vbCrLf & sd.FileName, "Export Berhasil", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Gagal export ADIF: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Using
    End Sub

    ' Tulis file ADIF dengan header standar Ham Radio:
    ' <EOH> menandai akhir header, diikuti daftar field per QSO, diakhiri <EOR>.
    Private Function TulisAdif(dt As DataTable, namaFile As String) As Integer
        ' Returns the number of records written, which equals the number of rows in the view.
        Dim n As Integer = 0
        Dim nl As String = vbCrLf
        Dim sb As New StringBuilder()
        Dim waktuSekarang As DateTime = DateTime.UtcNow

        '-- Header log --'
        sb.Append("ADIF Export from SYRENIX Logger" & nl)
        sb.Append("Copyright (c) " & waktuSekarang.Year.ToString() & ", ixsanix evvovel" & nl)
        sb.Append("----------------------------------" & nl)
        sb.Append("Logbook Name      : " & kegiatanNama & nl)
        sb.Append("Station Callsign  : " & kegiatanCallsignStasiun & nl)
        sb.Append("Operator Callsign : " & kegiatanCallsignOperator & nl)
        sb.Append("Grid              : " & kegiatanGrid & nl)
        ' Invariant culture keeps the header's date and time format the same whatever the Windows
        ' regional settings are.
        sb.Append("ADIF Created on   : " & waktuSekarang.ToString("M/d/yyyy", System.Globalization.CultureInfo.InvariantCulture) & _
                  "  " & waktuSekarang.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " UTC" & nl)
        ' Text before EOH is a free-form header. Each record after it is a series of tagged fields
        ' ended by EOR.
        sb.Append("<EOH>" & nl & nl)

        ' DataView untuk mengurutkan QSO berdasarkan tanggal lalu waktu secara ascending.
        Dim dv As New DataView(dt)
        ' Sorting is applied only when both columns exist. As zero-padded "yyyy-MM-dd" and
        ' "HH:mm:ss" text, date then time sorts in time order.
        If dt.Columns.Contains("TanggalUTC") AndAlso dt.Columns.Contains("WaktuUTC") Then
            dv.Sort = "TanggalUTC ASC, WaktuUTC ASC"
        End If

        '-- Data QSO --'
        For Each drv As DataRowView In dv
            Dim r As DataRow = drv.Row
            ' Keeps only the digits, so "yyyy-MM-dd" becomes 8 digits and "14:05:30" becomes
            ' "140530". A typed DateTime or TimeSpan value replaces this below.
            Dim tanggal As String = HanyaAngka(Kolom(r, "TanggalUTC"))
            Dim waktu As String = HanyaAngka(Kolom(r, "WaktuUTC"))

            ' Kolom tanggal/waktu bisa bertipe DateTime atau TimeSpan;
            ' format ulang sesuai tipe objek sebenarnya.
            If dt.Columns.Contains("TanggalUTC") AndAlso TypeOf r("TanggalUTC") Is DateTime Then
                ' Typed date values are formatted directly, avoiding digits from a
                ' culture-dependent string form.
                tanggal = CDate(r("TanggalUTC")).ToString("yyyyMMdd")
            End If
            If dt.Columns.Contains("WaktuUTC") AndAlso TypeOf r("WaktuUTC") Is DateTime Then
                waktu = CDate(r("WaktuUTC")).ToString("HHmmss")
            ElseIf dt.Columns.Contains("WaktuUTC") AndAlso TypeOf r("WaktuUTC") Is TimeSpan Then
                Dim ts = CType(r("WaktuUTC"), TimeSpan)
                waktu = ts.Hours.ToString("00") & ts.Minutes.ToString("00") & ts.Seconds.ToString("00")
            End If

            ' Pastikan format tanggal UTC selalu 8 digit (yyyyMMdd).
            If tanggal.Length > 8 Then tanggal = tanggal.Substring(0, 8)
            ' Pastikan format waktu UTC selalu 6 digit (HHmmss).
            If waktu.Length = 4 Then waktu &= "00"
            If waktu.Length > 6 Then waktu = waktu.Substring(0, 6)

            ' Records are indented by two spaces. FieldAdif adds a trailing space after each
            ' field, so the fields are already separated.
            sb.Append("  ")
            sb.Append(FieldAdif("QSO_DATE", tanggal))
            sb.Append(FieldAdif("TIME_ON", waktu))
            ' The same value is written as TIME_OFF, because no separate end time is read from the
            ' row.
            sb.Append(FieldAdif("TIME_OFF", waktu))
            sb.Append(FieldAdif("CALL", Kolom(r, "Callsign").ToUpper()))
            sb.Append(FieldAdif("FREQ", Kolom(r, "Freq")))
            ' The band is lowercased, so "40M" is written as "40m". The call and mode are
            ' uppercased.
            sb.Append(FieldAdif("BAND", Kolom(r, "Band").ToLower()))
            sb.Append(FieldAdif("MODE", Kolom(r, "Mode").ToUpper()))
            sb.Append(FieldAdif("RST_SENT", Kolom(r, "RSTSent")))
            sb.Append(FieldAdif("RST_RCVD", Kolom(r, "RSTRcvd")))
            sb.Append(FieldAdif("STATION_CALLSIGN", kegiatanCallsignStasiun.ToUpper()))
            sb.Append(FieldAdif("OPERATOR", kegiatanCallsignOperator.ToUpper()))
            sb.Append(FieldAdif("MY_GRIDSQUARE", kegiatanGrid.ToUpper()))
            ' Written empty on purpose, which produces "<GRIDSQUARE:0>".
            sb.Append(FieldAdif("GRIDSQUARE", ""))
            sb.Append(FieldAdif("NAME", Kolom(r, "Nama")))
            sb.Append("<EOR>" & nl & nl)
            n += 1
        Next

        ' UTF-8 without a byte order mark, so the file starts with the header text and the byte
        ' lengths from FieldAdif match the bytes in the file.
        File.WriteAllText(namaFile, sb.ToString(), New UTF8Encoding(False))
        Return n
    End Function

    ' Tulis field ADIF: <NAMA:panjang>isi. Kosong tetap ditulis dengan <NAMA:0>.
    Private Function FieldAdif(nama As String, isi As String) As String
        ' A null value is treated as empty and the value is trimmed before measuring, so the
        ' length always describes exactly the text that follows.
        Dim v As String = If(isi, "").Trim()
        ' Panjang field harus jumlah BYTE dari data UTF-8, bukan karakter,
        ' agar isi yang berisi huruf non-ASCII tidak membuat nilai
        ' panjang header <NAMA:len> berbeda dari data aktualnya.
        Dim panjang As Integer = Encoding.UTF8.GetByteCount(v)
        Return "<" & nama & ":" & panjang.ToString() & ">" & v & " "
    End Function

    '******************************************
    '* Helper kolom DataRow
    '******************************************
    Private Function Kolom(r As DataRow, nama As String) As String
        ' A missing column and a database NULL both give an empty string, so the export code never
        ' has to test for either.
        If Not r.Table.Columns.Contains(nama) OrElse r.IsNull(nama) Then Return ""
        Return Convert.ToString(r(nama)).Trim()
    End Function

    ' Buang semua karakter selain angka, untuk normalisasi tanggal/waktu UTC.
    Private Function HanyaAngka(s As String) As String
        ' Strips separators such as dashes and colons, so date and time strings of different
        ' formats reduce to comparable digit runs.
        Return System.Text.RegularExpressions.Regex.Replace(s, "[^0-9]", "")
    End Function

    ' Ambil seluruh QSO pada kegiatan aktif dan kirim ke form QSLku.
    ' QSO yang diklik kanan di grid (jika ada) jadi pilihan awal dropdown.
    Private Sub BukaKirimQslku()
        ' Loads every QSO of the activity in date and time order. The selected grid row, if any,
        ' is passed as the initial choice to the QSL dialog.
        If kegiatanId = -1 Then Exit Sub
        Dim daftar As New List(Of QsoKirim)
        Dim dt = Database.AmbilSemuaQSO(kegiatanId, "", "", "")
        Dim dv As New DataView(dt)
        If dt.Columns.Contains("TanggalUTC") AndAlso dt.Columns.Contains("WaktuUTC") Then
            dv.Sort = "TanggalUTC ASC, WaktuUTC ASC"
        End If
        ' Dropdown QSL harus dalam urutan yang sama dengan tampilan log,
        ' mulai dari QSO paling lama hingga paling aktual.
        For Each drv As DataRowView In dv
            ' Each row is reduced to the plain fields the QSL dialog needs, with call, band and
            ' mode uppercased.
            daftar.Add(QsoKirimDariBaris(drv.Row))
        Next

        ' QSO terpilih di grid (klik kanan) dikirim sebagai pilihan awal.
        Dim qsoTerpilih As QsoKirim = Nothing
        ' The grid is bound to a DataTable, so a selected row's DataBoundItem is a DataRowView.
        ' TryCast leaves the initial choice as Nothing in any other case.
        If dgvLog.SelectedRows.Count > 0 Then
            Dim drv = TryCast(dgvLog.SelectedRows(0).DataBoundItem, System.Data.DataRowView)
            If drv IsNot Nothing Then qsoTerpilih = QsoKirimDariBaris(drv.Row)
        End If

        ' Form kirim ditampilkan sebagai dialog modal.
        Using frm As New FrmKirimQslku(daftar, qsoTerpilih, kegiatanId, kegiatanCallsignStasiun.ToUpper())
            ' Shown modally, so the main log cannot change while QSLs are being prepared.
            IkonSyrenix.Pasang(frm)
            frm.ShowDialog(Me)
        End Using
    End Sub

    ' Sederhanakan satu baris DataTable untuk keperluan kirim QSL.
    Private Function QsoKirimDariBaris(r As DataRow) As QsoKirim
        ' Dates with 8 or more digits become "yyyy-MM-dd", and times with 4 or more digits become
        ' "HH:mm". Anything shorter is passed through as the original text.
        Dim q As New QsoKirim()
        q.KeCall = Kolom(r, "Callsign").ToUpper()
        q.Band = Kolom(r, "Band").ToUpper()
        q.Mode = Kolom(r, "Mode").ToUpper()
        q.RstSent = Kolom(r, "RSTSent")
        q.RstRcvd = Kolom(r, "RSTRcvd")
        q.Nama = Kolom(r, "Nama")

        ' Tanggal & Waktu bisa berupa DateTime atau string.
        Dim tgl = HanyaAngka(Kolom(r, "TanggalUTC"))
        ' A typed DateTime overrides the digit extraction. The date is then rebuilt with dashes
        ' from the first 8 digits.
        If r.Table.Columns.Contains("TanggalUTC") AndAlso TypeOf r("TanggalUTC") Is DateTime Then
            tgl = CDate(r("TanggalUTC")).ToString("yyyyMMdd")
        End If
        ' Jika digit tanggal lengkap (8), format sebagai yyyy-MM-dd.
        q.Tanggal = If(tgl.Length < 8, Kolom(r, "TanggalUTC"), tgl.Substring(0, 4) & "-" & tgl.Substring(4, 2) & "-" & tgl.Substring(6, 2))

        ' For "14:05:30" the digits are "140530", so Jam becomes "14:05". Seconds are dropped.
        Dim wkt = HanyaAngka(Kolom(r, "WaktuUTC"))
        If r.Table.Columns.Contains("WaktuUTC") AndAlso TypeOf r("WaktuUTC") Is DateTime Then
            wkt = CDate(r("WaktuUTC")).ToString("HHmm")
        End If
        q.Jam = If(wkt.Length >= 4, wkt.Substring(0, 2) & ":" & wkt.Substring(2, 2), Kolom(r, "WaktuUTC"))
        Return q
    End Function

    ''' <summary>
    ''' Asks for contest settings, then a file name, then writes the file. Cancelling either dialog
    ''' writes nothing.
    ''' </summary>
    Private Sub btnExportCabrillo_Click(sender As Object, e As EventArgs)
        If kegiatanId = -1 Then Exit Sub

        Dim dt = Database.AmbilSemuaQSO(kegiatanId, "", "", "")
        If dt.Rows.Count = 0 Then
            MessageBox.Show("Belum ada data QSO untuk diekspor pada kegiatan ini.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Isi Contest dari nama kegiatan jika masih kosong.
        If String.IsNullOrEmpty(cabrilloSetelan.Contest) Then
            ' The contest name is filled only while empty. cabrilloSetelan lives as long as the
            ' form, so a name changed in the dialog is kept for later exports.
            cabrilloSetelan.Contest = kegiatanNama.ToUpper()
        End If

        ' Tampilkan FormCabrillo untuk konfigurasi setelan sebelum ekspor.
        Using frm As New FormCabrillo(cabrilloSetelan)
            ' The dialog receives the same settings object, and TulisCabrillo below reads it after
            ' the dialog closes with OK.
            If frm.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
        End Using

        Using sd As New SaveFileDialog()
            sd.Filter = "Cabrillo File (*.log)|*.log|Cabrillo File (*.cbr)|*.cbr|Semua File (*.*)|*.*"
            Dim csBersih As String = System.Text.RegularExpressions.Regex.Replace(kegiatanCallsignStasiun.ToUpper(), "[^A-Z0-9]", "")
            If csBersih = "" Then csBersih = "SYRENIX"
            ' Uses the same cleaned station call and UTC date rule as the ADIF export, but with a
            ' .log extension.
            sd.FileName = csBersih & "_" & DateTime.UtcNow.ToString("yyyy-MM-dd") & ".log"
            If sd.ShowDialog() = DialogResult.OK Then
                Dim jumlah As Integer
                Try
                    jumlah = TulisCabrillo(dt, sd.FileName, cabrilloSetelan)
                    SetStatus(jumlah & " QSO berhasil diekspor ke Cabrillo.")
                    MessageBox.Show(jumlah & " QSO berhasil diekspor ke:" & vbCrLf & sd.FileName, "Export Cabrillo Berhasil", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Gagal export Cabrillo: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Using
    End Sub

    ' Tulis file Cabrillo 3.0 (.log). Setiap QSO menjadi satu baris "QSO:".
    Private Function TulisCabrillo(dt As DataTable, namaFile As String, st As SetelanCabrillo) As Integer
        ' Writes the header lines, then one "QSO:" line per row in date and time order, then
        ' END-OF-LOG, and returns the number of QSO lines.
        Dim n As Integer = 0
        Dim nl As String = vbCrLf
        Dim sb As New StringBuilder()

        ' Ambil callsign stasiun dari kegiatan aktif (nilai diisi di PilihKegiatan).
        Dim callsignStasiun As String = kegiatanCallsignStasiun.Trim().ToUpper()

        ' Several category lines have fixed values here. Only operator, band, mode and power come
        ' from the settings.
        sb.Append("START-OF-LOG: 3.0" & nl)
        sb.Append("CREATED-BY: SYRENIX Logger V1.6" & nl)
        sb.Append("CONTEST: " & st.Contest.Trim().ToUpper() & nl)
        sb.Append("CALLSIGN: " & callsignStasiun & nl)
        ' The locator line is written only when the activity has a grid, so no empty GRID-LOCATOR
        ' line appears.
        If kegiatanGrid.Trim() <> "" Then
            sb.Append("GRID-LOCATOR: " & kegiatanGrid.Trim().ToUpper() & nl)
        End If
        sb.Append("CATEGORY-OPERATOR: " & st.KategoriOperator & nl)
        sb.Append("CATEGORY-ASSISTED: NON-ASSISTED" & nl)
        sb.Append("CATEGORY-BAND: " & st.KategoriBand & nl)
        sb.Append("CATEGORY-MODE: " & st.KategoriMode & nl)
        sb.Append("CATEGORY-POWER: " & st.KategoriPower & nl)
        sb.Append("CATEGORY-STATION: FIXED" & nl)
        sb.Append("CATEGORY-TRANSMITTER: ONE" & nl)
        sb.Append("CLAIMED-SCORE: 0" & nl)
        sb.Append("OPERATORS: " & kegiatanCallsignOperator.Trim().ToUpper() & nl)
        ' Name, address and email are written only when filled in the Cabrillo settings.
        If st.Nama.Trim() <> "" Then sb.Append("NAME: " & st.Nama.Trim() & nl)
        If st.Alamat.Trim() <> "" Then sb.Append("ADDRESS: " & st.Alamat.Trim() & nl)
        If st.Email.Trim() <> "" Then sb.Append("EMAIL: " & st.Email.Trim() & nl)
        sb.Append("SOAPBOX: Log dibuat dengan SYRENIX Logger V1.6 by EVVOVEL" & nl)

        Dim dv As New DataView(dt)
        If dt.Columns.Contains("TanggalUTC") AndAlso dt.Columns.Contains("WaktuUTC") Then
            dv.Sort = "TanggalUTC ASC, WaktuUTC ASC"
        End If
        n = 0
        For Each drv As DataRowView In dv
            Dim r As DataRow = drv.Row
            ' Incremented before use, so the first line gets serial 001 and the count returned
            ' equals the lines written.
            n += 1

            ' Digits only, then reformatted below as YYYY-MM-DD when 8 or more digits are present.
            ' A shorter value stays as bare digits.
            Dim tanggal As String = HanyaAngka(Kolom(r, "TanggalUTC"))
            Dim waktu As String = HanyaAngka(Kolom(r, "WaktuUTC"))
            If dt.Columns.Contains("TanggalUTC") AndAlso TypeOf r("TanggalUTC") Is DateTime Then
                tanggal = CDate(r("TanggalUTC")).ToString("yyyyMMdd")
            End If
            ' After this the time is cut or padded to 4 characters: "140530" becomes "1405", and
            ' "12" becomes "1200".
            If dt.Columns.Contains("WaktuUTC") AndAlso TypeOf r("WaktuUTC") Is DateTime Then
                waktu = CDate(r("WaktuUTC")).ToString("HHmmss")
            End If
            ' Format YYYY-MM-DD
            If tanggal.Length >= 8 Then tanggal = tanggal.Substring(0, 4) & "-" & tanggal.Substring(4, 2) & "-" & tanggal.Substring(6, 2)
            ' Pastikan waktu selalu 4 digit (HHMM)
            waktu = waktu.PadRight(4, "0"c).Substring(0, 4)

            Dim exchKirim As String
            ' With serial numbers on, the seventh QSO sends "007". Past 999, four digits are sent,
            ' for example "1234".
            If st.ExchKirimNomorUrut Then
                exchKirim = n.ToString("000")
            Else
                exchKirim = st.ExchKirim.Trim().ToUpper()
            End If

            ' Exchange diterima: pilihan acuan nilai berdasarkan flag kategori.
            Dim exchTerima As String = ""
            ' 1 uses the province field, 2 uses the notes field, and any other value leaves the
            ' received exchange empty, so it is left out of the line.
            Select Case st.ExchTerimaDari
                Case 1 : exchTerima = Kolom(r, "Provinsi").ToUpper()
                Case 2 : exchTerima = Kolom(r, "Catatan").ToUpper()
            End Select
            ' Hilangkan spasi di field Exchange agar lolos validator Cabrillo 3.0.
            exchKirim = exchKirim.Replace(" ", "")
            ' Spaces are removed from both exchanges, so "JAWA BARAT" becomes "JAWABARAT" and
            ' stays one column.
            exchTerima = exchTerima.Replace(" ", "")

            ' RST default 59 jika kosong.
            Dim rSent As String = Kolom(r, "RSTSent") : Dim rRcvd As String = Kolom(r, "RSTRcvd")
            ' A missing report in either direction is written as 59.
            If rSent = "" Then rSent = "59"
            If rRcvd = "" Then rRcvd = "59"

            ' Format kolom sesuai spesifikasi Cabrillo 3.0 (kolom harus pas).
            Dim qso As New StringBuilder("QSO: ")
            ' For 7.130 MHz SSB the line begins "QSO:  7130 PH", followed by the date, the time,
            ' and the station call padded to 13 characters.
            qso.Append(FrekCabrillo(Kolom(r, "Freq"), Kolom(r, "Band")).PadLeft(5))  ' Freq right-justified 5
            qso.Append(" " & ModeCabrillo(Kolom(r, "Mode")))                         ' Mode 2 char
            qso.Append(" " & tanggal)                                                ' YYYY-MM-DD
            qso.Append(" " & waktu)                                                  ' HHMM
            qso.Append(" " & callsignStasiun.PadRight(13))                           ' stasiun rata kiri
            qso.Append(" " & rSent.PadLeft(3))                                       ' RST right 3
            ' Leaving out an empty sent exchange shifts the later columns six characters left,
            ' instead of writing a blank column.
            If exchKirim <> "" Then qso.Append(" " & exchKirim.PadRight(6))         ' nomor urut/kirim rata kiri 6
            qso.Append(" " & Kolom(r, "Callsign").ToUpper().PadRight(13))            ' lawan rata kiri
            qso.Append(" " & rRcvd.PadLeft(3))                                       ' RST right 3
            If exchTerima <> "" Then qso.Append(" " & exchTerima)                    ' exchange diterima

            ' TrimEnd removes the padding left when the line ends with a padded field.
            sb.Append(qso.ToString().TrimEnd() & nl)
        Next

        sb.Append("END-OF-LOG:" & nl)
        ' Written as UTF-8 without a byte order mark, so the first line begins exactly with
        ' START-OF-LOG.
        File.WriteAllText(namaFile, sb.ToString(), New UTF8Encoding(False))
        Return n
    End Function

    ' Konversi frekuensi form (MHz) ke satuan Cabrillo (kHz untuk HF, MHz dasar untuk VHF/UHF).
    ' Jika freq kosong/nol, tebak band dasar dari nama band.
    Private Function FrekCabrillo(freq As String, band As String) As String
        ' Commas are accepted as decimal points. "7,074" and "7.074" both parse to 7.074.
        Dim mhz As Decimal
        If [Decimal].TryParse(freq.Replace(",", "."), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, mhz) AndAlso mhz > 0 Then
            ' HF is converted to whole kHz: 7.074 gives 7074. CLng rounds halves to even, so
            ' 14.0745 gives 14074.
            If mhz < 30 Then                                     ' HF
                Dim khz = CLng(mhz * 1000)                       ' MHz -> kHz bulat '
                Return khz.ToString()
            End If
            ' VHF and UHF entries are reduced to band labels: 50.313 gives "50", 144.174 gives
            ' "144", and 432.100 gives "432". 450 MHz and above go to the band table instead.
            If mhz < 54 Then Return "50"            ' 6m
            If mhz < 148 Then Return "144"          ' 2m
            If mhz < 450 Then Return "432"          ' 70cm
        End If

        ' Fallback: ubah tabel dari band ke frekuensi dasar.
        Select Case band.ToUpper()
            Case "160M" : Return "1800"
            Case "80M" : Return "3500"
            Case "40M" : Return "7000"
            Case "30M" : Return "10100"
            Case "20M" : Return "14000"
            Case "17M" : Return "18068"
            Case "15M" : Return "21000"
            Case "12M" : Return "24890"
            Case "10M" : Return "28000"
            Case "6M" : Return "50"
            Case "2M" : Return "144"
            Case "70CM" : Return "432"
            ' An unknown band with no usable frequency is written as "0".
            Case Else : Return "0"
        End Select
    End Function

    ' Singkatan 2 karakter mode untuk Cabrillo 3.0.
    Private Function ModeCabrillo(mode As String) As String
        ' Every mode not listed, including FT8, FT4 and PSK31, is written as DG.
        Select Case mode.ToUpper()
            Case "CW" : Return "CW"
            Case "SSB", "AM", "FM", "LSB", "USB" : Return "PH"
            Case "RTTY" : Return "RY"
            Case Else : Return "DG"
        End Select
    End Function

    '**************************************'
    '*  IMPOR ADIF:
    '*  Baca file .adi lalu masukkan ke tabel QSO.
    '**************************************'
    Private Sub btnImportAdif_Click(sender As Object, e As EventArgs)
        ' Does nothing without an active activity, and also when the file dialog is cancelled.
        If kegiatanId = -1 Then Exit Sub

        Using ofd As New OpenFileDialog()
            ofd.Filter = "ADIF File (*.adi;*.adif)|*.adi;*.adif|Semua File (*.*)|*.*"
            If ofd.ShowDialog() = DialogResult.OK Then
                Try
                    ' The count shown is the value returned by the import. The follow-up call with
                    ' the active activity id and the grid reload run only if the import did not
                    ' throw.
                    Dim jumlah = AdifIO.ImporDariAdif(ofd.FileName)
                    Database.PindahkanQsoTanpaKegiatan(kegiatanId)
                    MuatDaftarLog()
                    PerbaruiStatistik()
                    SetStatus(jumlah & " QSO berhasil diimpor ke kegiatan """ & kegiatanNama & """.")
                    MessageBox.Show(jumlah & " QSO berhasil diimpor dari file ADIF ke kegiatan """ & kegiatanNama & """.", "Import Berhasil", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Gagal import ADIF: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Using
    End Sub

    '**************************************'
    '*  RADIO CAT: indikator di panel + tombol 
    '**************************************'
    Private Function SusunRadio() As Panel
        ' Builds the CAT strip: status dot and labels on the left, a dark LCD with frequency and
        ' mode in the middle, and the connect and settings buttons anchored right.
        Dim pnl As New Panel()
        pnl.Dock = DockStyle.Top
        pnl.Height = 46
        pnl.Width = LEBAR_AWAL
        pnl.BackColor = Color.White

        ' Indikator titik status.
        lblRadioDot.Text = "●"
        lblRadioDot.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        lblRadioDot.ForeColor = Color.Silver
        lblRadioDot.AutoSize = True
        lblRadioDot.Left = 10 : lblRadioDot.Top = 11
        pnl.Controls.Add(lblRadioDot)

        ' Nama radio dan status koneksi.
        lblRadioNama.Text = pengaturanRadio.NamaRadio.ToUpper()
        lblRadioNama.Font = New Font("Consolas", 10, FontStyle.Bold)
        lblRadioNama.ForeColor = warnaTeksGelap
        lblRadioNama.AutoSize = False
        lblRadioNama.AutoEllipsis = True
        lblRadioNama.Width = 192 : lblRadioNama.Height = 18
        lblRadioNama.Left = 32 : lblRadioNama.Top = 5
        pnl.Controls.Add(lblRadioNama)

        lblRadioStatus.Text = "Belum terhubung"
        lblRadioStatus.Font = New Font("Segoe UI", 8)
        lblRadioStatus.ForeColor = Color.Gray
        lblRadioStatus.AutoSize = False
        lblRadioStatus.AutoEllipsis = True
        lblRadioStatus.Left = 33 : lblRadioStatus.Top = 24
        lblRadioStatus.Width = 190 : lblRadioStatus.Height = 16
        pnl.Controls.Add(lblRadioStatus)

        ' LCD panel frekuensi angka digital.
        Dim lcd As New Panel()
        lcd.Left = 230 : lcd.Top = 5 : lcd.Width = 300 : lcd.Height = 36
        lcd.BackColor = warnaTeksGelap
        pnl.Controls.Add(lcd)

        ' Shown until the first reading arrives, and again after PutuskanRadio resets it.
        lblLcdFreq.Text = "--.---.---"
        lblLcdFreq.Font = New Font("Consolas", 17, FontStyle.Bold)
        lblLcdFreq.ForeColor = Color.FromArgb(120, 200, 255)
        lblLcdFreq.AutoSize = False
        lblLcdFreq.TextAlign = ContentAlignment.MiddleRight
        lblLcdFreq.Left = 4 : lblLcdFreq.Top = 0
        lblLcdFreq.Width = 172 : lblLcdFreq.Height = 36
        lcd.Controls.Add(lblLcdFreq)

        Dim lblLcdMHz As New Label()
        lblLcdMHz.Text = "MHz"
        lblLcdMHz.Font = New Font("Segoe UI", 8)
        lblLcdMHz.ForeColor = warnaTombolHover
        lblLcdMHz.AutoSize = True
        lblLcdMHz.Left = 178 : lblLcdMHz.Top = 16
        lcd.Controls.Add(lblLcdMHz)

        ' Mini LCD Mode.
        lblLcdMode.Text = "---"
        lblLcdMode.Font = New Font("Consolas", 9, FontStyle.Bold)
        lblLcdMode.ForeColor = warnaTeksGelap
        lblLcdMode.BackColor = warnaTombolHover
        lblLcdMode.AutoSize = False
        lblLcdMode.TextAlign = ContentAlignment.MiddleCenter
        lblLcdMode.Left = 226 : lblLcdMode.Top = 9
        lblLcdMode.Width = 64 : lblLcdMode.Height = 18
        lcd.Controls.Add(lblLcdMode)

        ' Tombol setting radio (kanan paling).
        btnRadioSetting.Text = "⚙"
        btnRadioSetting.Width = 34 : btnRadioSetting.Height = 30
        ' 954 + 34 = 988, the same right edge as the other right-anchored buttons at the initial
        ' width.
        btnRadioSetting.Left = 954 : btnRadioSetting.Top = 8
        btnRadioSetting.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnRadioSetting.TabStop = False
        GayaTombol(btnRadioSetting)
        pnl.Controls.Add(btnRadioSetting)
        AddHandler btnRadioSetting.Click, Sub() BukaPengaturanRadio()
        tipForm.SetToolTip(btnRadioSetting, "Pengaturan radio: jenis radio, COM port, baud rate")

        ' Tombol hubungkan radio.
        btnRadio.Text = "🔌 Hubungkan Radio"
        btnRadio.Width = 160 : btnRadio.Height = 30
        ' Placed 6 pixels left of the settings button, at 954 - 6 - 160 = 788.
        btnRadio.Left = btnRadioSetting.Left - 6 - btnRadio.Width : btnRadio.Top = 8
        btnRadio.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnRadio.TabStop = False
        GayaTombol(btnRadio)
        btnRadio.BackColor = warnaAksen : btnRadio.ForeColor = Color.White
        btnRadio.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        pnl.Controls.Add(btnRadio)
        AddHandler btnRadio.Click, AddressOf btnRadio_Click

        Dim garis As New Label()
        garis.Dock = DockStyle.Bottom : garis.Height = 1 : garis.BackColor = warnaTombol
        pnl.Controls.Add(garis)
        Return pnl
    End Function

    ''' <summary>
    ''' One button toggles between connect and disconnect, based on whether the port is open.
    ''' </summary>
    Private Sub btnRadio_Click(sender As Object, e As EventArgs)
        If radio.Terbuka Then
            PutuskanRadio() : SetStatus("Radio diputuskan.")
        Else
            HubungkanRadio(True)
        End If
    End Sub

    ''' <summary>
    ''' Returns False on Cancel, so HubungkanRadio can stop. On OK the name label is refreshed and
    ''' an open connection is reopened with the new settings.
    ''' </summary>
    Private Function BukaPengaturanRadio() As Boolean
        Using frm As New FormPengaturanRadio(pengaturanRadio)
            If frm.ShowDialog(Me) <> DialogResult.OK Then Return False
        End Using
        ' Nama radio mungkin berubah tipe; perbarui tampilan.
        lblRadioNama.Text = pengaturanRadio.NamaRadio.ToUpper()
        ' Jika sedang terhubung, sambung ulang untuk menerapkan setelan baru.
        If radio.Terbuka Then PutuskanRadio() : HubungkanRadio(True)
        ' In the single-line If above, both the disconnect and the reconnect depend on the port
        ' being open. A closed port only gets its status refreshed.
        TampilkanStatusRadio()
        Return True
    End Function

    ''' <summary>
    ''' With no port set, a silent call returns at once. An interactive call opens the settings
    ''' dialog and gives up if the port is still empty afterwards.
    ''' </summary>
    Private Sub HubungkanRadio(tampilkanError As Boolean)
        If String.IsNullOrEmpty(pengaturanRadio.PortName) Then
            If Not tampilkanError Then Exit Sub
            If Not BukaPengaturanRadio() Then Exit Sub
            If String.IsNullOrEmpty(pengaturanRadio.PortName) Then Exit Sub
        End If

        Try
            ' An exception from opening the port is handled below, and polling is never started.
            radio.Buka(pengaturanRadio)
        Catch ex As Exception
            TampilkanStatusRadio()
            SetStatus("Gagal membuka " & pengaturanRadio.PortName & ": " & ex.Message)
            If tampilkanError Then _
                MessageBox.Show("Gagal membuka " & pengaturanRadio.PortName & ":" & vbCrLf & ex.Message & vbCrLf & vbCrLf & _
                                "Pastikan kabel CAT/CI-V terpasang, port COM benar, dan port tidak sedang dipakai aplikasi lain (mis. WSJT-X, Flrig, OmniRig).", _
                                "Radio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End Try

        ' Resets the poll counter, the 2.5 second connecting period and the last-shown diagnosis,
        ' so each new connection starts with clean diagnostics.
        pollCounter = 0
        waktuHubungRadio = DateTime.Now
        diagnosaTerakhir = ""
        ' A polling setting under 100 ms is raised to 100 ms.
        tmrRadio.Interval = Math.Max(100, pengaturanRadio.PollingMs)
        tmrRadio.Start()
        ' Asks once right away, so the first reading does not wait a full polling interval.
        radio.MintaFrekuensi()

        btnRadio.Text = "⏏ Putuskan Radio"
        btnRadio.BackColor = Color.FromArgb(230, 126, 34)
        btnRadio.FlatAppearance.BorderColor = Color.FromArgb(230, 126, 34)
        TampilkanStatusRadio()
        SetStatus("Radio: port " & pengaturanRadio.PortName & " dibuka, menunggu data dari radio...")
    End Sub

    ''' <summary>
    ''' Stops polling before closing the port, then restores the connect button and clears the LCD.
    ''' </summary>
    Private Sub PutuskanRadio()
        tmrRadio.Stop()
        radio.Tutup()
        btnRadio.Text = "🔌 Hubungkan Radio"
        btnRadio.BackColor = warnaAksen
        btnRadio.FlatAppearance.BorderColor = warnaAksen
        lblLcdFreq.Text = "--.---.---" : lblLcdMode.Text = "---"
        TampilkanStatusRadio()
    End Sub

    ''' <summary>
    ''' Shows one of three states: grey when the port is closed, green when the radio answered
    ''' within the last 3 seconds, and orange with a diagnosis otherwise. Called on every poll tick
    ''' and every frequency reply.
    ''' </summary>
    Private Sub TampilkanStatusRadio()
        If Not radio.Terbuka Then
            lblRadioDot.ForeColor = Color.Silver
            lblRadioStatus.ForeColor = Color.Gray
            ' Beri petunjuk "langkah berikutnya" sesuai kondisi setelan.
            If String.IsNullOrEmpty(pengaturanRadio.PortName) Then
                lblRadioStatus.Text = "Belum terhubung (atur port di ⚙)"
            Else
                lblRadioStatus.Text = "Belum terhubung · " & pengaturanRadio.PortName
            End If
        ElseIf (DateTime.Now - radio.TerakhirRespon).TotalSeconds < 3 Then
            ' Radio aktif merespons identitas/frekuensi.
            lblRadioDot.ForeColor = Color.FromArgb(39, 174, 96)
            lblRadioStatus.ForeColor = Color.FromArgb(39, 174, 96)
            lblRadioStatus.Text = "Terhubung · " & pengaturanRadio.PortName & " · " & pengaturanRadio.BaudRate
        Else
            ' Sudah buka port tapi belum ada respons dari radio.
            ' Beri diagnosa spesifik di status bar dan tooltip. Jumlah byte
            ' TX/RX dicantumkan agar operator tahu data benar-benar lewat port atau tidak.
            lblRadioDot.ForeColor = Color.FromArgb(230, 126, 34)  ' oranye
            lblRadioStatus.ForeColor = Color.FromArgb(230, 126, 34)
            ' Masa "menghubungkan" 2.5 detik pertama sejak diklik.
            If (DateTime.Now - waktuHubungRadio).TotalSeconds < 2.5 Then
                ' For the first 2.5 seconds after connecting, only "connecting" is shown, so no
                ' diagnosis appears before the radio could have answered.
                lblRadioStatus.Text = pengaturanRadio.PortName & ": menghubungkan..."
                Return
            End If
            ' Batas (detik) agar suatu kejadian dianggap masih baru.
            Const BATAS As Double = 5.0
            ' The byte counters are added to every diagnosis, so the tooltip shows whether
            ' anything is moving on the port at all.
            Dim byteInfo As String = " [TX " & radio.JumlahByteKirim & " / RX " & radio.JumlahByte & " byte]"
            Dim status As String
            Dim diagnosa As String
            ' Causes are tested in a fixed order and the first match wins: write error, unexpected
            ' CI-V address, rejected command, echo only, unreadable data, and finally nothing
            ' received.
            If radio.ErrorTerakhir <> "" Then
                ' Port ERROR saat kirim data (misalnya DTR/RTS pemicu gangguan).
                status = "Gagal kirim"
                diagnosa = "Radio: gagal menulis ke " & pengaturanRadio.PortName & ": " & radio.ErrorTerakhir & ". Coba ubah centang DTR/RTS di ⚙, atau cabut-colok kabel."
            ElseIf radio.AlamatLainTerlihat <> 0 Then
                ' Data CI-V masuk dari alamat yang bukan alamat radio di setelan.
                status = "Radio di alamat " & radio.AlamatLainTerlihat.ToString("X2") & "?"
                ' Both addresses are formatted as two hex digits, so they can be compared with the
                ' radio menu.
                diagnosa = "Radio: terdeteksi perangkat CI-V dengan alamat " & radio.AlamatLainTerlihat.ToString("X2") & _
                           ", tapi di ⚙ tertulis " & pengaturanRadio.AlamatRadio.ToString("X2") & _
                           ". Ubah Alamat Radio di ⚙."
            ElseIf (DateTime.Now - radio.TerakhirDitolak).TotalSeconds < BATAS Then
                status = "Perintah ditolak"
                diagnosa = "Radio: menjawab ""?;"" (perintah ditolak). Kemungkinan jenis radio yang dipilih di ⚙ tidak sesuai dengan radio yang tersambung."
            ElseIf (DateTime.Now - radio.TerakhirEcho).TotalSeconds < BATAS Then
                status = "Kabel OK, radio diam"
                diagnosa = "Radio: kabel CI-V tersambung (echo terbaca), tapi radio tidak menjawab. Cek di menu radio: CI-V Address = " & _
                           pengaturanRadio.AlamatRadio.ToString("X2") & " dan CI-V Baud = " & _
                           pengaturanRadio.BaudRate & " (atau Auto), radio menyala."
            ElseIf (DateTime.Now - radio.TerakhirByte).TotalSeconds < BATAS Then
                status = "Data tak terbaca"
                diagnosa = "Radio: ada data masuk di " & pengaturanRadio.PortName & " tapi tidak dikenali. Kemungkinan baud rate tidak sama dengan menu radio, atau jenis radio di ⚙ salah."
            Else
                status = "Tidak ada data"
                If pengaturanRadio.Protokol = ProtokolRadio.IcomCiv Then
                    diagnosa = "Radio: tidak ada data sama sekali dari " & pengaturanRadio.PortName & ". Cek kabel ke jack REMOTE (CI-V), pastikan port COM benar, lalu coba centang DTR dan RTS di ⚙."
                Else
                    diagnosa = "Radio: tidak ada jawaban dari " & pengaturanRadio.PortName & ". Cek: baud rate sama dengan menu CAT RATE di radio, RTS dicentang bila menu CAT RTS = ON, dan port COM benar (radio USB sering punya 2 port, coba yang lain)."
                End If
            End If
            diagnosa &= byteInfo
            lblRadioStatus.Text = pengaturanRadio.PortName & ": " & status
            tipForm.SetToolTip(lblRadioStatus, diagnosa)
            ' This runs on every poll, so the status bar is written only when the diagnosis text
            ' changes. That keeps other status messages from being replaced over and over.
            If diagnosa <> diagnosaTerakhir Then
                diagnosaTerakhir = diagnosa
                SetStatus(diagnosa)
            End If
            Return    ' Jangan ubah tipForm ke teks singkat di bawah.
        End If
        ' Cleared once the radio answers or the port is closed, so the same problem is reported
        ' again if it comes back.
        diagnosaTerakhir = ""
        tipForm.SetToolTip(lblRadioStatus, lblRadioStatus.Text)
    End Sub

    ' Setiap interval: baca port, minta frekuensi,
    ' dan sela-sela minta mode (mode jarang berubah, tidak perlu tiap poll).
    Private Sub tmrRadio_Tick(sender As Object, e As EventArgs)
        ' If the port has closed underneath the timer, the UI is reset and polling stops.
        If Not radio.Terbuka Then PutuskanRadio() : SetStatus("Koneksi radio terputus.") : Exit Sub
        ' Baca manual data yang sudah tiba di port,
        ' agar port selalu terbaca meski tidak dalam mode event.
        radio.BacaManual()
        pollCounter += 1
        ' Mode changes less often than frequency, so one tick in four asks for the mode: ticks 1,
        ' 5, 9 and so on.
        If pollCounter Mod 4 = 1 Then
            radio.MintaMode()
        Else
            radio.MintaFrekuensi()
        End If
        TampilkanStatusRadio()
    End Sub

    ' Callback dari RadioCat (jalan di thread latar belakang) -> alih ke UI thread.
    Private Sub Radio_FrekuensiDiterima(hz As Long)
        ' Skips the call once the form is disposed or has no handle. The empty Catch absorbs the
        ' failure if the handle goes away between the check and BeginInvoke.
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        Try
            BeginInvoke(New Action(Of Long)(AddressOf TerimaFrekuensiRadio), hz)
        Catch
        End Try
    End Sub

    Private Sub Radio_ModeDiterima(kode As Byte)
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        Try
            BeginInvoke(New Action(Of Byte)(AddressOf TerimaModeRadio), kode)
        Catch
        End Try
    End Sub

    ' Mini LCD selalu up-to-date. Form hanya disesuaikan jika operator tidak sedang
    ' mengedit QSO dan belum pernah ganti band/mode dalam 1.5 detik terakhir
    ' (supaya tidak rebutan saat operator memilih band baru).
    Private Function BolehSinkronDariRadio() As Boolean
        ' False while a QSO is being edited or within 1.5 seconds of the form sending to the
        ' radio. The LCD is still updated in both cases.
        Return idSedangDiedit = -1 AndAlso DateTime.Now >= abaikanRadioSampai
    End Function

    ''' <summary>
    ''' Updates the LCD first, and copies the reading into the form only when syncing is allowed and
    ''' the operator is not in the frequency box.
    ''' </summary>
    Private Sub TerimaFrekuensiRadio(hz As Long)
        lblLcdFreq.Text = FormatLcd(hz)
        TampilkanStatusRadio()
        If Not BolehSinkronDariRadio() Then Exit Sub
        If txtFreq.Focused Then Exit Sub
        ' The flag stops the band change below from loading a table frequency or sending back to
        ' the radio, and stops the text change from counting as typed by the user.
        sedangIsiOtomatis = True
        Try
            Dim teksBaru As String = FormatMhz(hz)
            ' A reading of 7,074,000 Hz becomes "7.074", and the band is set to 40M.
            If txtFreq.Text <> teksBaru Then txtFreq.Text = teksBaru
            Dim band As String = BandDariFrekuensi(hz)
            ' Outside the known ranges, or for a band not in the list, the current band is left
            ' unchanged.
            If band <> "" AndAlso cboBand.Text <> band AndAlso cboBand.Items.Contains(band) Then cboBand.SelectedItem = band
        Finally
            sedangIsiOtomatis = False
        End Try
    End Sub

    ''' <summary>
    ''' The LCD always shows the radio's mode. The form follows it only when ModeIkutRadio is on and
    ''' syncing is allowed.
    ''' </summary>
    Private Sub TerimaModeRadio(kode As Byte)
        lblLcdMode.Text = RadioCat.NamaMode(kode)
        If Not pengaturanRadio.ModeIkutRadio Then Exit Sub
        If Not BolehSinkronDariRadio() Then Exit Sub
        Dim modeForm As String = ModeFormDariRadio(kode, cboMode.Text)
        ' Changing the selection raises PerbaruiFrekuensiOtomatis, which the flag turns into a
        ' no-op, so the frequency received from the radio is kept.
        If modeForm <> "" AndAlso cboMode.Text <> modeForm AndAlso cboMode.Items.Contains(modeForm) Then
            sedangIsiOtomatis = True
            Try
                cboMode.SelectedItem = modeForm
            Finally
                sedangIsiOtomatis = False
            End Try
        End If
    End Sub

    ' Kirim frekuensi input form ke radio (jika terhubung, form tidak sedang diisi otomatis, dan atur-radio aktif).
    Private Sub KirimFormKeRadio(kirimMode As Boolean)
        ' Sends only when the port is open, form-to-radio control is enabled in the settings, the
        ' form is not being filled by code, and no QSO is being edited.
        If Not radio.Terbuka OrElse Not pengaturanRadio.FormAturRadio Then Exit Sub
        If sedangIsiOtomatis Then Exit Sub
        If idSedangDiedit <> -1 Then Exit Sub

        Dim hz As Long = HzDariTeks(txtFreq.Text)
        ' Text that does not parse or is outside 0 to 500 MHz gives 0, and nothing is sent.
        If hz <= 0 Then Exit Sub
        radio.SetFrekuensi(hz)
        If kirimMode Then
            Dim kodeMode As Integer = KodeRadioDariMode(cboMode.Text, hz)
            If kodeMode >= 0 Then radio.SetMode(CByte(kodeMode))
        End If
        ' Opens the 1.5 second window during which radio readings do not change the form, then
        ' shows the sent value on the LCD at once.
        abaikanRadioSampai = DateTime.Now.AddMilliseconds(1500)
        lblLcdFreq.Text = FormatLcd(hz)
    End Sub

    ' Konversi kode mode radio ke nama mode form.
    Private Function ModeFormDariRadio(kode As Byte, modeSekarang As String) As String
        ' Codes 0 and 1 map to SSB, 2 to AM, 3 and 7 to CW, 4 and 8 to RTTY, and 5 and 6 to FM.
        ' Any other code gives an empty string, which leaves the form unchanged.
        Select Case kode
            Case 0, 1
                ' The radio cannot report FT8, FT4 or PSK31 as such. When code 1 arrives while one
                ' of those is selected, the selection is kept instead of being changed to SSB.
                If kode = 1 AndAlso (modeSekarang = "FT8" OrElse modeSekarang = "FT4" OrElse modeSekarang = "PSK31") Then Return modeSekarang
                Return "SSB"
            Case 2 : Return "AM"
            Case 3, 7 : Return "CW"
            Case 4, 8 : Return "RTTY"
            Case 5, 6 : Return "FM"
            Case Else : Return ""
        End Select
    End Function

    ' Mode form -> kode radio.
    Private Function KodeRadioDariMode(mode As String, hz As Long) As Integer
        Select Case mode
            ' SSB is sent as code 0 below 10 MHz and as code 1 from 10 MHz up: 7.130 MHz gives 0,
            ' and 14.200 MHz gives 1.
            Case "SSB" : Return If(hz >= 10000000L, 1, 0)
            Case "FT8", "FT4", "PSK31" : Return 1
            Case "AM" : Return 2
            Case "CW" : Return 3
            Case "RTTY" : Return 4
            Case "FM" : Return 5
            Case Else : Return -1
        End Select
    End Function

    ' Tentukan band form berdasarkan frekuensi (Hz -> band).
    Private Function BandDariFrekuensi(hz As Long) As String
        ' The ranges include both ends. A frequency in a gap, such as 5 MHz, returns an empty
        ' string.
        Dim mhz As Double = hz / 1000000.0
        If mhz >= 1.8 AndAlso mhz <= 2.0 Then Return "160M"
        If mhz >= 3.5 AndAlso mhz <= 4.0 Then Return "80M"
        If mhz >= 7.0 AndAlso mhz <= 7.3 Then Return "40M"
        If mhz >= 10.1 AndAlso mhz <= 10.15 Then Return "30M"
        If mhz >= 14.0 AndAlso mhz <= 14.35 Then Return "20M"
        If mhz >= 18.068 AndAlso mhz <= 18.168 Then Return "17M"
        If mhz >= 21.0 AndAlso mhz <= 21.45 Then Return "15M"
        If mhz >= 24.89 AndAlso mhz <= 24.99 Then Return "12M"
        If mhz >= 28.0 AndAlso mhz <= 29.7 Then Return "10M"
        If mhz >= 50.0 AndAlso mhz <= 54.0 Then Return "6M"
        If mhz >= 144.0 AndAlso mhz <= 148.0 Then Return "2M"
        If mhz >= 430.0 AndAlso mhz <= 440.0 Then Return "70CM"
        Return ""
    End Function

    '**************************************'
    '*  konversi frekuensi untuk radio
    '**************************************'
    Private Function HzDariTeks(teks As String) As Long
        ' Accepts a comma as the decimal point and only values between 0 and 500 MHz. "7.074"
        ' gives 7,074,000 Hz, and "abc" or "600" gives 0.
        Dim mhz As Decimal
        If Decimal.TryParse(teks.Trim().Replace(",", "."), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, mhz) _
           AndAlso mhz > 0 AndAlso mhz < 500 Then
            Return CLng(mhz * 1000000D)
        End If
        Return 0
    End Function
    Private Function FormatMhz(hz As Long) As String
        ' Rounds to three decimals in the invariant culture: 7,074,250 Hz becomes "7.074", with a
        ' dot whatever the system locale.
        Return (CDec(hz) / 1000000D).ToString("0.000", Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Splits the value into MHz, kHz and Hz groups: 14,074,500 Hz gives 14, 74 and 500, shown as
    ''' "14.074.500".
    ''' </summary>
    Private Function FormatLcd(hz As Long) As String
        Dim mhz As Long = hz \ 1000000L
        Dim khz As Long = (hz \ 1000L) Mod 1000L
        Dim h As Long = hz Mod 1000L
        Return $"{mhz}.{khz:000}.{h:000}"
    End Function

    '**************************************'
    '*  DAFTAR LOG & STATISTIK (FILTER AKTIF)
    '**************************************'
    Private Sub MuatDaftarLog()
        ' Index 0 of each filter combo means no filter, and the search text is trimmed before it
        ' is passed on.
        If kegiatanId = -1 Then Exit Sub
        Dim bandFilter As String = "" : If cboFilterBand.SelectedIndex > 0 Then bandFilter = cboFilterBand.Text
        Dim modeFilter As String = "" : If cboFilterMode.SelectedIndex > 0 Then modeFilter = cboFilterMode.Text
        Dim dt = Database.AmbilSemuaQSO(kegiatanId, txtCari.Text.Trim(), bandFilter, modeFilter)
        ' Binding a new table rebuilds the columns, so the headers, hidden Id and widths are
        ' applied again after every load.
        dgvLog.DataSource = dt
        ' Id stays in the bound data for edit, delete and QSL selection, but is hidden from view.
        If dgvLog.Columns.Contains("Id") Then dgvLog.Columns("Id").Visible = False
        SetHeaderJikaAda("Callsign", "Callsign")
        SetHeaderJikaAda("Band", "Band")
        SetHeaderJikaAda("Freq", "Freq")
        SetHeaderJikaAda("Mode", "Mode")
        SetHeaderJikaAda("TanggalUTC", "Tanggal")
        SetHeaderJikaAda("WaktuUTC", "UTC")
        SetHeaderJikaAda("RSTSent", "Tx")
        SetHeaderJikaAda("RSTRcvd", "Rx")
        SetHeaderJikaAda("Nama", "Nama")
        SetHeaderJikaAda("Provinsi", "Provinsi")
        SetHeaderJikaAda("Catatan", "Catatan")

        AturLebarKolom()
    End Sub

    Private Sub SetHeaderJikaAda(namaKolom As String, headerBaru As String)
        If dgvLog.Columns.Contains(namaKolom) Then dgvLog.Columns(namaKolom).HeaderText = headerBaru
    End Sub

    ''' <summary>
    ''' Short columns get fixed widths. Callsign, Nama, Provinsi and Catatan share the rest in the
    ''' ratio 90 : 170 : 110 : 90, so Nama gets 170 / 460, about 37 percent.
    ''' </summary>
    Private Sub AturLebarKolom()
        SetKolomTetap("Band", 55) : SetKolomTetap("Freq", 75) : SetKolomTetap("Mode", 55)
        SetKolomTetap("TanggalUTC", 90) : SetKolomTetap("WaktuUTC", 75)
        SetKolomTetap("RSTSent", 40) : SetKolomTetap("RSTRcvd", 40)
        SetPorsiKolom("Callsign", 90.0F) : SetPorsiKolom("Nama", 170.0F)
        SetPorsiKolom("Provinsi", 110.0F) : SetPorsiKolom("Catatan", 90.0F)
        If dgvLog.Columns.Contains("Callsign") Then
            dgvLog.Columns("Callsign").DefaultCellStyle.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        End If
    End Sub

    ''' <summary>
    ''' Turning off auto-size and setting both width and minimum width keeps the column from growing
    ''' or shrinking as the window is resized.
    ''' </summary>
    Private Sub SetKolomTetap(namaKolom As String, lebar As Integer)
        If dgvLog.Columns.Contains(namaKolom) Then
            dgvLog.Columns(namaKolom).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            dgvLog.Columns(namaKolom).Width = lebar
            dgvLog.Columns(namaKolom).MinimumWidth = lebar
        End If
    End Sub

    ''' <summary>
    ''' A fill weight only sets a share of the leftover width. The 60 pixel minimum keeps a narrow
    ''' window from squeezing the column to nothing.
    ''' </summary>
    Private Sub SetPorsiKolom(namaKolom As String, porsi As Single)
        If dgvLog.Columns.Contains(namaKolom) Then
            dgvLog.Columns(namaKolom).FillWeight = porsi
            dgvLog.Columns(namaKolom).MinimumWidth = 60
        End If
    End Sub

    ''' <summary>
    ''' The three counters start at 0 and show whatever values they hold after AmbilStatistik
    ''' returns for the active activity.
    ''' </summary>
    Private Sub PerbaruiStatistik()
        If kegiatanId = -1 Then Exit Sub
        Dim totalQso As Integer = 0, totalCallsign As Integer = 0, totalBand As Integer = 0
        Database.AmbilStatistik(kegiatanId, totalQso, totalCallsign, totalBand)
        lblTotalQsoNilai.Text = "QSO: " & totalQso.ToString()
        lblCallsignUnikNilai.Text = "Callsign: " & totalCallsign.ToString()
        lblBandUnikNilai.Text = "Band: " & totalBand.ToString()
    End Sub

    ''' <summary>
    ''' The single place that writes the status bar, used by lookups, saves, exports and radio
    ''' diagnostics.
    ''' </summary>
    Private Sub SetStatus(pesan As String)
        lblStatus.Text = pesan
    End Sub

End Class
