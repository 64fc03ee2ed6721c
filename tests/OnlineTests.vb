''' <summary>
''' Tests the features that talk to the test server. These are callsign lookup (local callbook
''' first, then online, with the result saved locally), pulling callbook entries from the server,
''' and sending QSOs to QSLku from the Kirim QSL dialog. Server.Permintaan records incoming
''' requests, so a count taken before an action shows whether that action reached the server.
''' KirimQsl returns a dialog handler that fills in the API address and key, sends, and waits for
''' completion. It collects the result rows, status texts, generated message and clipboard content
''' into a list that the tests assert on.
''' </summary>
Public Class OnlineTests

    ''' <summary>
    ''' Text of any named control; used here for text boxes, labels and radio buttons.
    ''' </summary>
    Private Shared Function Teks(f As Form, nama As String) As String
        Return Ambil(Of Control)(f, nama).Text
    End Function

    Private Shared Function Status(f As Form1) As String
        Return Ambil(Of ToolStripStatusLabel)(f, "lblStatus").Text
    End Function

    <Fact>
    Public Sub CariCallsign_LokalDulu_LaluOnlineDisimpan_TakDikenal_OfflineTidakBertanya()
        Using f = BukaLog("Uji Cari")
            Database.SimpanCallbook("YB8LOK", "Lokal", "Bali", "")
            ' Request count before the lookups, so later checks only see requests made by this
            ' test.
            Dim n = Server.Permintaan.Count
            Isi(f, "txtCallsign", "YB8LOK")
            Klik(f, "btnCariCallsign")
            ' A local hit fills name and province without going online.
            Tunggu(Function() Status(f) = "Ditemukan di Callbook lokal: Lokal")
            Assert.Equal({"Lokal", "Bali"}, {Teks(f, "txtNama"), Teks(f, "txtProvinsi")})

            ' Diketik saja: dicari otomatis 400 ms kemudian, lokal lalu online.
            Klik(f, "btnBersihkan")
            ' Typing alone starts the lookup; the callsign is not in the callbook, so the server
            ' is asked and its answer is stored locally.
            Isi(f, "txtCallsign", "yc1onl")
            Tunggu(Function() Status(f) = "Ditemukan: Andi Online. Data disimpan ke Callbook lokal.")
            Assert.Equal({"Andi Online", "Jawa Barat"}, {Teks(f, "txtNama"), Teks(f, "txtProvinsi")})
            Assert.Equal("Jawa Barat", Database.CariCallbook("YC1ONL")("Provinsi"))
            ' The request carries the callsign uppercased.
            Assert.Contains("GET /aa/proxy.php?callsign=YC1ONL", Server.Permintaan.Skip(n))

            Klik(f, "btnBersihkan")
            Isi(f, "txtCallsign", "YC1OFF")
            Klik(f, "btnCariCallsign")
            ' A callsign unknown both locally and online is reported and not saved.
            Tunggu(Function() Status(f) = "Callsign YC1OFF tidak ditemukan. Lanjutkan input manual.")
            Assert.Null(Database.CariCallbook("YC1OFF"))

            ' With offline forced, lookups stay local.
            Ambil(Of CheckBox)(f, "chkModeOffline").Checked = True
            Klik(f, "btnBersihkan")
            n = Server.Permintaan.Count
            Isi(f, "txtCallsign", "YC2ONL")
            Klik(f, "btnCariCallsign")
            ' Pompa waits 1000 ms; False means no new request reached the server.
            Assert.False(Pompa(Function() Server.Permintaan.Count > n, 1000))
            Assert.Equal("Callsign YC2ONL tidak ditemukan di Callbook lokal.", Status(f))
            Assert.Equal("", Teks(f, "txtNama"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateCallbook_DariServerMengisiCallbook()
        Siapkan()
        Using f As New Form2()
            f.Show()
            ' Yes confirms the update and OK closes the result message, whose text is pesan(1).
            Dim pesan = DenganDialog(Sub() Klik(f, "btnUpdateServer"), Tekan("Yes"), Tekan("OK"))
            Assert.Equal("Update Berhasil: 3 entry berhasil diperbarui dari server.", pesan(1))
            Assert.Contains("Total entry Callbook: ", Teks(f, "lblJumlah"))
        End Using
        ' Server entries keep commas and quotes inside their fields.
        Assert.Equal("Eko, S.T.", Database.CariCallbook("YC4SRV")("Nama"))
        Assert.Equal("kata ""rapi""", Database.CariCallbook("YC5SRV")("Catatan"))
    End Sub

    ' Di dialog Kirim QSL: isi alamat dan kunci, kirim, tunggu selesai, catat hasilnya, tutup.
    Private Shared Function KirimQsl(kunci As String, hasil As List(Of String), Optional semua As Boolean = True) As Action(Of Form)
        Return Sub(d)
                   Isi(d, "txtApi", ALAMAT_STANDIN & "api_receive_qso.php") : Isi(d, "txtKey", kunci)
                   Ambil(Of RadioButton)(d, If(semua, "rdoBelum", "rdoTerpilih")).Checked = True
                   Klik(d, "btnKirim")
                   ' Waits until the send finishes, which the status signals by starting with
                   ' "Selesai.".
                   Pompa(Function() Teks(d, "lblStatus").StartsWith("Selesai."))
                   For Each item As ListViewItem In Ambil(Of ListView)(d, "lvHasil").Items
                       hasil.Add(String.Join(" | ", item.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text)))
                   Next
                   hasil.AddRange({Teks(d, "lblStatus"), Teks(d, "rdoBelum"), Teks(d, "txtPesan")})
                   ' Copies the message to the clipboard, which is read back below.
                   CariKontrol(Of Button)(d).First(Function(b) b.Text = "💬 Salin Pesan").PerformClick()
                   hasil.AddRange({Teks(d, "lblStatus"), Clipboard.GetText()})
                   d.Close()
               End Sub
    End Function

    <Fact>
    Public Sub KirimQsl_YangBelumTerkirim_OkDiingat_LawanBelumTerdaftarDitolak()
        Using f = BukaLog("Uji QSL")
            ' Each entry holds callsign, band, mode and minute; minutes 8 and 9 keep the two QSO
            ' times distinct.
            For Each qso In {"YC1ONL|20M|CW|8", "YB9XXX|40M|SSB|9"}
                Dim p = qso.Split("|"c)
                Ambil(Of DateTimePicker)(f, "dtpTanggal").Value = New DateTime(2026, 5, 6)
                Ambil(Of DateTimePicker)(f, "dtpWaktu").Value = New DateTime(2026, 5, 6, 7, CInt(p(3)), 9)
                LogQso(f, p(0), p(1), p(2))
            Next
            Dim hasil As New List(Of String)
            DenganDialog(Sub() Klik(f, "btnKirimQsl"), KirimQsl("kunci-yb1abc", hasil))
            ' The registered callsign is accepted and the unknown one rejected; afterwards the
            ' option reports 1 of 2 QSOs still unsent, so the accepted QSO is remembered.
            Assert.Equal({
                "YC1ONL | 2026-05-06 07:08 | 20M CW | OK | QSO dengan YC1ONL dicatat (Pending).",
                "YB9XXX | 2026-05-06 07:09 | 40M SSB | DITOLAK | Callsign YB9XXX belum terdaftar di QSLku.",
                "Selesai. 1 dari 2 QSO berhasil dicatat di QSLku.",
                "Semua QSO yang belum terkirim (1 dari 2)"}, hasil.Take(4))
            Assert.StartsWith("Halo YC1ONL, terima kasih atas QSO-nya tgl 2026-05-06 07:08 UTC di 20M CW. QSL Card dari YB1ABC", hasil(4))
            Assert.Equal({"Pesan disalin, tinggal tempel di WhatsApp / Telegram.", hasil(4)}, hasil.Skip(5))
            ' The server received the QSO as a comma-separated record, with RST 59 in both
            ' directions.
            Assert.Contains("YB1ABC,YC1ONL,2026-05-06,07:08,20M,CW,59,59", Server.QsoDicatat)
            Dim cfg = Path.Combine(FolderUji, "SYRENIXLogger")
            ' The key is saved to qslku.cfg in the SYRENIXLogger folder under the test folder.
            Assert.Contains("Key=kunci-yb1abc", File.ReadAllLines(Path.Combine(cfg, "qslku.cfg")))
            Dim kunci = File.ReadAllLines(Path.Combine(cfg, "qslku_terkirim.txt"))
            ' Sent QSOs are remembered one per line, ending with callsign, date, time, band and
            ' mode after a leading field.
            Assert.Single(kunci.Where(Function(k) k.EndsWith("|YC1ONL|2026-05-06|07:08|20M|CW")))
        End Using
    End Sub

    <Fact>
    Public Sub KirimQsl_KunciSalahGagalTidakDiingat_KunciKosongDitolak()
        Using f = BukaLog("Uji QSL Kunci")
            LogQso(f, "YC1ONL")
            ' Selects the only row so the selected-rows option sends it.
            PilihBaris(Grid(f), 0)
            Dim hasil As New List(Of String)
            DenganDialog(Sub() Klik(f, "btnKirimQsl"), KirimQsl("kunci-salah", hasil, semua:=False))
            Assert.EndsWith(" | GAGAL | API key tidak dikenal.", hasil(0))
            ' A failed send is not remembered: the QSO still counts as unsent.
            Assert.Equal("Semua QSO yang belum terkirim (1 dari 1)", hasil(2))

            Dim kosong = Sub(d As Form)
                             ' A blank key is rejected; the dialog is then closed, and the message
                             ' appears as the second dialog, so its text is pesan(1).
                             Isi(d, "txtKey", " ")
                             Klik(d, "btnKirim")
                             d.Close()
                         End Sub
            Dim pesan = DenganDialog(Sub() Klik(f, "btnKirimQsl"), kosong, Tekan("OK"))
            Assert.Equal("QSLku: Isi dulu Alamat API & API Key dari halaman API Integrasi di QSLku.", pesan(1))
        End Using
    End Sub
End Class
