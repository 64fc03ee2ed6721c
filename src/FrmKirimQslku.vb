' Builds, entirely in code, a dialog that sends QSO records one at a time to an online QSL card
' service and shows each result. The constructor loads the saved settings and sent-log through
' QslkuApi.Muat, lays out the controls with Susun, then fills in the count on the "all unsent"
' option. On send, the click handler saves the typed address and key, picks the QSOs with
' YangAkanDikirim, and posts each one on a background task through QslkuApi.KirimSatu. It records
' each success in the sent-log and then rebuilds the message for the other stations with
' BuatPesan. The sent-log, keyed per activity id, decides which QSOs count as unsent, both in the
' displayed count and in the send list.
Partial Public Class FrmKirimQslku

    ''' <summary>
    ''' All QSOs of the current activity. Both the unsent count and the bulk send list filter this
    ''' list against the sent-log.
    ''' </summary>
    Private ReadOnly daftarSemua As List(Of QsoKirim)   ' semua QSO kegiatan aktif
    Private ReadOnly terpilih As QsoKirim               ' QSO yang sedang dipilih (bisa Nothing)
    ''' <summary>
    ''' Activity id passed to every sent-log lookup and mark, so checking and recording build the
    ''' key the same way.
    ''' </summary>
    Private ReadOnly kegiatanId As Integer
    ''' <summary>
    ''' Own callsign, used only in the greeting and sign-off of the chat message.
    ''' </summary>
    Private ReadOnly stasiun As String

    ''' <summary>
    ''' Palette shared by the headings and GayaTombol; changing these recolours every styled button
    ''' and heading.
    ''' </summary>
    Private ReadOnly warnaAksen As Color = Color.FromArgb(41, 128, 185)
    Private ReadOnly warnaTombol As Color = Color.FromArgb(174, 214, 241)
    Private ReadOnly warnaTombolHover As Color = Color.FromArgb(133, 193, 233)
    Private ReadOnly warnaTeksGelap As Color = Color.FromArgb(21, 67, 96)

    Public Sub New(ByVal semua As List(Of QsoKirim), ByVal qsoTerpilih As QsoKirim,
                   ByVal idKegiatan As Integer, ByVal callStasiun As String)
        daftarSemua = semua
        terpilih = qsoTerpilih
        kegiatanId = idKegiatan
        stasiun = callStasiun
        ' Must run before Susun, which copies AlamatApi and ApiKey into the settings boxes. Later
        ' calls return at once, so reopening the form does not reread the files.
        QslkuApi.Muat()
        Me.Text = "Kirim QSL Card ke QSLku"
        ' Autoscaling is off because every control below is placed at fixed pixel coordinates laid
        ' out for this 820x702 client area.
        Me.AutoScaleMode = AutoScaleMode.None
        Me.ClientSize = New Size(820, 702)
        Me.MinimumSize = New Size(836, 679)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Font = New Font("Segoe UI", 9.0!)
        Me.BackColor = Color.FromArgb(235, 244, 253)
        Susun()
        ' PerbaruiJumlah supplies rdoBelum's caption, which Susun never sets, so it has to run
        ' once here.
        PerbaruiJumlah()
    End Sub

    ''' <summary>
    ''' Primary buttons get the accent fill and bold white text; the others get the light fill and
    ''' dark text. Both share the flat accent border and the hover colour.
    ''' </summary>
    Private Sub GayaTombol(ByVal b As Button, ByVal utama As Boolean)
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderColor = warnaAksen
        b.FlatAppearance.MouseOverBackColor = warnaTombolHover
        b.Cursor = Cursors.Hand
        If utama Then
            b.BackColor = warnaAksen
            b.ForeColor = Color.White
            b.Font = New Font("Segoe UI", 9.5!, FontStyle.Bold)
        Else
            b.BackColor = warnaTombol
            b.ForeColor = warnaTeksGelap
        End If
    End Sub

    ''' <summary>
    ''' Adds a bold accent heading at (x, y) straight onto the form and returns it.
    ''' </summary>
    Private Function Judul(ByVal teks As String, ByVal x As Integer, ByVal y As Integer) As Label
        Dim lb As New Label()
        lb.Text = teks : lb.Left = x : lb.Top = y : lb.AutoSize = True
        lb.Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)
        lb.ForeColor = warnaAksen
        Me.Controls.Add(lb)
        Return lb
    End Function

    ''' <summary>
    ''' The lambda captures url, so each button opens its own address through BukaWeb. The height is
    ''' fixed at 26.
    ''' </summary>
    Private Function TombolLink(ByVal teks As String, ByVal url As String,
                                ByVal x As Integer, ByVal y As Integer, ByVal w As Integer) As Button
        Dim b As New Button()
        b.Text = teks : b.Left = x : b.Top = y : b.Width = w : b.Height = 26
        GayaTombol(b, False)
        AddHandler b.Click, Sub() BukaWeb(url)
        Me.Controls.Add(b)
        Return b
    End Function

    ''' <summary>
    ''' Places every control at absolute coordinates from top to bottom: usage steps and web
    ''' buttons, settings, send choices, results list, status line, then the link and message for
    ''' the other station.
    ''' </summary>
    Private Sub Susun()
        ' ---------- area kiri: cara menggunakan + tautan ----------
        Judul("Cara menggunakan", 15, 10)
        Dim lbl As New Label()
        lbl.Left = 15
        lbl.Top = 34
        lbl.Width = 790
        lbl.Height = 130
        lbl.ForeColor = warnaTeksGelap
        lbl.Text = "1.  Daftar / login di QSLku, lalu buat desain kartu QSL Anda di halaman Desain Kartu, klik Simpan Kartu QSL." & vbCrLf &
    "2.  Buka menu API Integrasi di QSLku, klik Buat API Key, salin key-nya, lalu tempel di kolom API Key di bawah (cukup sekali)." & vbCrLf &
    "3.  Pilih QSO yang mau dikirim, klik  KIRIM KE QSLku." & vbCrLf &
    "4.  Lawan QSO harus sudah terdaftar di QSLku. Kalau belum, QSO-nya ditolak; minta mereka daftar dulu, lalu kirim ulang." & vbCrLf &
    "5.  QSO masuk sebagai Pending. Lawan QSO login ke QSLku, buka Logbook QSO, klik Konfirmasi:" & vbCrLf &
    "      kartu QSL dari desain Anda otomatis terkirim ke email mereka." & vbCrLf &
    "6.  Kartu QSL juga bisa diunduh kapan saja di halaman Download (link di bawah) - login dulu dengan callsign masing-masing."
        Me.Controls.Add(lbl)
        TombolLink("🎨 Buka Desain Kartu", QslkuApi.HALAMAN_DESAIN, 15, 168, 160)
        TombolLink("🔑 Ambil API Key", QslkuApi.HALAMAN_API, 181, 168, 140)
        TombolLink("📒 Logbook QSLku", QslkuApi.HALAMAN_LOGBOOK, 327, 168, 140)
        TombolLink("⬇ Halaman Download", QslkuApi.HALAMAN_DOWNLOAD, 473, 168, 160)

        Dim lblL As New Label()
        lblL.Text = "Link download QSL:" : lblL.Left = 15 : lblL.Top = 207 : lblL.AutoSize = True
        lblL.Font = New Font("Segoe UI", 9.0!, FontStyle.Bold) : lblL.ForeColor = warnaTeksGelap
        Me.Controls.Add(lblL)
        Dim txtLinkDl As New TextBox()
        txtLinkDl.Left = 145 : txtLinkDl.Top = 204 : txtLinkDl.Width = 390
        txtLinkDl.ReadOnly = True : txtLinkDl.BackColor = Color.White
        txtLinkDl.Text = QslkuApi.HALAMAN_DOWNLOAD
        Me.Controls.Add(txtLinkDl)
        Dim btnSalinLinkDl As New Button()
        btnSalinLinkDl.Text = "📋 Salin Link Download" : btnSalinLinkDl.Left = 543 : btnSalinLinkDl.Top = 202
        btnSalinLinkDl.Width = 180 : btnSalinLinkDl.Height = 26 : GayaTombol(btnSalinLinkDl, False)
        AddHandler btnSalinLinkDl.Click, Sub()
                                             Salin(QslkuApi.HALAMAN_DOWNLOAD, "Link download disalin: " & QslkuApi.HALAMAN_DOWNLOAD)
                                         End Sub
        Me.Controls.Add(btnSalinLinkDl)

        ' ---------- pengaturan ----------
        Judul("Pengaturan", 15, 248)
        Dim lb2 As Label
        lb2 = New Label() : lb2.Text = "Alamat API" : lb2.Left = 15 : lb2.Top = 274 : lb2.AutoSize = True : Me.Controls.Add(lb2)
        txtApi.Left = 100 : txtApi.Top = 271 : txtApi.Width = 420 : txtApi.Text = QslkuApi.AlamatApi : Me.Controls.Add(txtApi)
        lb2 = New Label() : lb2.Text = "API Key" : lb2.Left = 15 : lb2.Top = 303 : lb2.AutoSize = True : Me.Controls.Add(lb2)
        ' The key starts masked; chkLihat toggles the mask.
        txtKey.Left = 100 : txtKey.Top = 300 : txtKey.Width = 420 : txtKey.UseSystemPasswordChar = True : txtKey.Text = QslkuApi.ApiKey : Me.Controls.Add(txtKey)
        chkLihat.Text = "Lihat" : chkLihat.Left = 528 : chkLihat.Top = 302 : chkLihat.AutoSize = True
        ' Ticked shows the key in clear; unticked masks it again.
        AddHandler chkLihat.CheckedChanged, Sub() txtKey.UseSystemPasswordChar = Not chkLihat.Checked
        Me.Controls.Add(chkLihat)

        ' ---------- pilihan yang dikirim ----------
        Judul("Kirim", 15, 338)
        rdoTerpilih.Left = 15 : rdoTerpilih.Top = 362 : rdoTerpilih.AutoSize = True
        ' With no selected QSO, this option is disabled and the bulk option is checked instead, so
        ' YangAkanDikirim takes its bulk path.
        rdoTerpilih.Text = If(terpilih IsNot Nothing, "QSO dipilih (" & terpilih.KeCall & ")", "QSO dipilih (tidak ada)")
        rdoTerpilih.Enabled = (terpilih IsNot Nothing)
        Me.Controls.Add(rdoTerpilih)
        rdoBelum.Left = 230 : rdoBelum.Top = 362 : rdoBelum.AutoSize = True : Me.Controls.Add(rdoBelum)
        If terpilih IsNot Nothing Then rdoTerpilih.Checked = True Else rdoBelum.Checked = True

        chkUlang.Left = 15 : chkUlang.Top = 388 : chkUlang.AutoSize = True
        chkUlang.Text = "Kirim ulang juga QSO yang sudah pernah terkirim"
        ' Re-sending changes which QSOs qualify, so the count on rdoBelum is recomputed on every
        ' toggle.
        AddHandler chkUlang.CheckedChanged, Sub() PerbaruiJumlah()
        Me.Controls.Add(chkUlang)

        btnKirim.Text = "📨 KIRIM KE QSLku" : btnKirim.Left = 620 : btnKirim.Top = 360 : btnKirim.Width = 185 : btnKirim.Height = 50
        GayaTombol(btnKirim, True)
        AddHandler btnKirim.Click, AddressOf btnKirim_Click
        Me.Controls.Add(btnKirim)

        ' ---------- hasil ----------
        lvHasil.Left = 15 : lvHasil.Top = 418 : lvHasil.Width = 790 : lvHasil.Height = 140
        ' btnKirim_Click writes the status into SubItems(3) and the server message into
        ' SubItems(4), so these five columns must keep this order.
        lvHasil.View = View.Details : lvHasil.FullRowSelect = True : lvHasil.GridLines = True : lvHasil.HeaderStyle = ColumnHeaderStyle.Nonclickable
        lvHasil.Columns.Add("Callsign", 90) : lvHasil.Columns.Add("Tanggal / UTC", 120) : lvHasil.Columns.Add("Band / Mode", 90)
        lvHasil.Columns.Add("Status", 75) : lvHasil.Columns.Add("Keterangan dari QSLku", 390)
        Me.Controls.Add(lvHasil)
        lblStatus.Left = 15 : lblStatus.Top = 562 : lblStatus.Width = 790 : lblStatus.Height = 20
        lblStatus.Font = New Font("Segoe UI", 9.0!, FontStyle.Bold) : lblStatus.ForeColor = warnaTeksGelap
        Me.Controls.Add(lblStatus)

        ' ---------- pesan & link untuk lawan QSO ----------
        Judul("Link untuk lawan QSO", 15, 586)
        txtLink.Left = 15 : txtLink.Top = 612 : txtLink.Width = 520 : txtLink.ReadOnly = True : txtLink.BackColor = Color.White
        txtLink.Text = QslkuApi.HALAMAN_DOWNLOAD
        Me.Controls.Add(txtLink)
        Dim btnSalinLink As New Button() : btnSalinLink.Text = "📋 Salin Link" : btnSalinLink.Left = 543 : btnSalinLink.Top = 610
        btnSalinLink.Width = 120 : btnSalinLink.Height = 26 : GayaTombol(btnSalinLink, False)
        AddHandler btnSalinLink.Click, Sub() Salin(txtLink.Text, "Link disalin.")
        Me.Controls.Add(btnSalinLink)
        Dim btnSalinPesan As New Button() : btnSalinPesan.Text = "💬 Salin Pesan" : btnSalinPesan.Left = 669 : btnSalinPesan.Top = 610
        btnSalinPesan.Width = 136 : btnSalinPesan.Height = 26 : GayaTombol(btnSalinPesan, False)
        AddHandler btnSalinPesan.Click, Sub() Salin(txtPesan.Text, "Pesan disalin, tinggal tempel di WhatsApp / Telegram.")
        Me.Controls.Add(btnSalinPesan)
        txtPesan.Left = 15 : txtPesan.Top = 642 : txtPesan.Width = 790 : txtPesan.Height = 50
        txtPesan.Multiline = True : txtPesan.ScrollBars = ScrollBars.Vertical
        Me.Controls.Add(txtPesan)

        ' Nothing selects the generic greeting, used until a send finishes.
        BuatPesan(Nothing)
    End Sub

    ''' <summary>
    ''' If the browser cannot be started, the exception is shown in a warning box instead of
    ''' escaping the click handler.
    ''' </summary>
    Private Sub BukaWeb(ByVal url As String)
        Try
            Process.Start(url)
        Catch ex As Exception
            MessageBox.Show("Tidak bisa membuka browser: " & ex.Message, "QSLku", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Shows info in green on the status line after copying. If the clipboard call throws, the
    ''' exception is swallowed and the status line is left unchanged.
    ''' </summary>
    Private Sub Salin(ByVal teks As String, ByVal info As String)
        Try
            Clipboard.SetText(teks)
            lblStatus.ForeColor = Color.FromArgb(39, 174, 96)
            lblStatus.Text = info
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns only the selected QSO when that option is checked. Otherwise it returns every unsent
    ''' QSO of the activity, or all of them when re-send is ticked. Example: 10 QSOs with 4 in the
    ''' sent-log and re-send off gives 6.
    ''' </summary>
    Private Function YangAkanDikirim() As List(Of QsoKirim)
        Dim hasil As New List(Of QsoKirim)
        ' Also checks terpilih, so a checked option with no QSO behind it falls through to the
        ' bulk path.
        If rdoTerpilih.Checked AndAlso terpilih IsNot Nothing Then
            hasil.Add(terpilih)
        Else
            For Each q In daftarSemua
                If chkUlang.Checked OrElse Not QslkuApi.SudahTerkirim(q, kegiatanId) Then hasil.Add(q)
            Next
        End If
        Return hasil
    End Function

    ''' <summary>
    ''' Uses the same test as the bulk path of YangAkanDikirim; the caption matches what will be
    ''' sent only while the two tests agree. Example: 10 QSOs with 4 sent shows "(6 dari 10)", and
    ''' with re-send ticked shows "(10)".
    ''' </summary>
    Private Sub PerbaruiJumlah()
        Dim jumlah = 0
        For Each q In daftarSemua
            If chkUlang.Checked OrElse Not QslkuApi.SudahTerkirim(q, kegiatanId) Then jumlah += 1
        Next
        rdoBelum.Text = If(chkUlang.Checked,
                           "Semua QSO kegiatan ini (" & jumlah & ")",
                           "Semua QSO yang belum terkirim (" & jumlah & " dari " & daftarSemua.Count & ")")
    End Sub

    ''' <summary>
    ''' One success greets that callsign with its date, time, band and mode. Several successes greet
    ''' each distinct callsign once. Nothing or an empty list gives a generic greeting. Example:
    ''' successes for X, Y, X produce "Halo rekan X, Y".
    ''' </summary>
    Private Sub BuatPesan(ByVal berhasil As List(Of QsoKirim))
        ' Pesan untuk lawan QSO (WhatsApp / Telegram).
        Dim salam As String
        If berhasil IsNot Nothing AndAlso berhasil.Count = 1 Then
            Dim q = berhasil(0)
            salam = "Halo " & q.KeCall & ", terima kasih atas QSO-nya tgl " & q.Tanggal & " " & q.Jam &
                    " UTC di " & q.Band & " " & q.Mode & ". "
        ElseIf berhasil IsNot Nothing AndAlso berhasil.Count > 1 Then
            Dim calls As New List(Of String)
            For Each x In berhasil
                ' List.Contains compares strings case-sensitively, so "x" and "X" would both be
                ' listed.
                If Not calls.Contains(x.KeCall) Then calls.Add(x.KeCall)
            Next
            salam = "Halo rekan " & String.Join(", ", calls.ToArray()) & ", terima kasih atas QSO-nya. "
        Else
            salam = "Halo rekan, terima kasih atas QSO-nya. "
        End If
        txtPesan.Text = salam &
            "QSL Card dari " & stasiun & " sudah saya kirim lewat QSLku. " &
            "1) Login di " & QslkuApi.HALAMAN_LOGBOOK & " lalu klik Konfirmasi pada QSO kita " &
            "(kartu otomatis terkirim ke email). " &
            "2) Download kartu QSL-nya di " & QslkuApi.HALAMAN_DOWNLOAD & " . " &
            "73 de " & stasiun
    End Sub

    ''' <summary>
    ''' Settings are saved before any validation, so the typed values persist even when the click
    ''' stops early. Each QSO is awaited before the next, so sends run strictly one after another.
    ''' </summary>
    Private Async Sub btnKirim_Click(sender As Object, e As EventArgs)
        ' Simpan pengaturan, validasi, lalu kirim satu per satu.
        QslkuApi.AlamatApi = txtApi.Text.Trim()
        QslkuApi.ApiKey = txtKey.Text.Trim()
        QslkuApi.SimpanPengaturan()

        Dim daftar = YangAkanDikirim()
        If daftar.Count = 0 Then
            MessageBox.Show("Tidak ada QSO yang akan dikirim. Jika sudah pernah terkirim, centang 'Kirim ulang juga...'.", "QSLku",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Both values were trimmed above, so this rejects blank and whitespace-only entries.
        If QslkuApi.AlamatApi.Trim() = "" OrElse QslkuApi.ApiKey.Trim() = "" Then
            MessageBox.Show("Isi dulu Alamat API & API Key dari halaman API Integrasi di QSLku.", "QSLku", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Stays disabled through all the awaits, which blocks a second click from starting a
        ' parallel run.
        btnKirim.Enabled = False
        lvHasil.Items.Clear()
        Dim berhasil As New List(Of QsoKirim)
        For Each q In daftar
            lblStatus.ForeColor = Color.FromArgb(52, 73, 94)
            lblStatus.Text = "Mengirim " & q.KeCall & " ... (" & berhasil.Count & " berhasil sejauh ini)"
            ' The row appears as "Mengirim" before the request, so the user can see which QSO is
            ' in flight. It is updated in place afterwards.
            Dim item = lvHasil.Items.Add(q.KeCall)
            item.SubItems.Add(q.Tanggal & " " & q.Jam)
            item.SubItems.Add(q.Band & " " & q.Mode)
            item.SubItems.Add("Mengirim")
            item.SubItems.Add("")
            ' KirimSatu runs on a thread-pool thread, catches its own exceptions and fills
            ' q.Status and q.Pesan. After the await, code runs on the UI thread again, so the
            ' controls below can be updated.
            Await System.Threading.Tasks.Task.Run(Sub() QslkuApi.KirimSatu(q))
            ' Only "OK" is recorded. GAGAL and DITOLAK QSOs stay unsent and are picked up again by
            ' the next bulk send.
            If q.Status = "OK" Then QslkuApi.TandaiTerkirim(q, kegiatanId)
            item.SubItems(3).Text = q.Status
            item.SubItems(4).Text = q.Pesan
            item.ForeColor = If(q.Status = "OK", Color.FromArgb(39, 174, 96), Color.FromArgb(192, 57, 43))
            If q.Status = "OK" Then berhasil.Add(q)
        Next
        btnKirim.Enabled = True
        lblStatus.ForeColor = Color.FromArgb(39, 174, 96)
        lblStatus.Text = "Selesai. " & berhasil.Count & " dari " & daftar.Count & " QSO berhasil dicatat di QSLku."
        ' The message names only this run's successes. With re-send off, the count drops by the
        ' number of new successes.
        BuatPesan(berhasil)
        PerbaruiJumlah()
    End Sub
End Class
