''' <summary>
''' Tests the QSO entry form (Form1) with an activity opened by BukaLog. It covers logging with
''' validation and duplicate prompts, editing by double-click, single and bulk deletion, and grid
''' filters. It also covers typing aids (callsign cleanup, dupe hint, suffix mode, frequency
''' defaults, UTC now, clear) and the online/offline indicator, and tests the database duplicate
''' check directly. The grid lists the newest QSO first, so expected lists run from the last QSO
''' logged back to the first.
''' </summary>
Public Class LogTests

    ''' <summary>
    ''' Text of a status strip label, found by name.
    ''' </summary>
    Private Shared Function Status(f As Form1, nama As String) As String
        Return Ambil(Of ToolStripStatusLabel)(f, nama).Text
    End Function

    ''' <summary>
    ''' One column of every grid row, in the order shown.
    ''' </summary>
    Private Shared Function Kolom(f As Form1, nama As String) As List(Of String)
        Return Grid(f).Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(nama).Value)).ToList()
    End Function

    <Fact>
    Public Sub LogQso_TersimpanDanFormBersih_KosongDitolak_DuplikatDitanya()
        Using f = BukaLog("Uji Log")
            ' An empty callsign is rejected before anything is saved.
            Dim pesan = DenganDialog(Sub() Klik(f, "btnLogQSO"), Tekan("OK"))
            Assert.Equal("Validasi: Callsign wajib diisi.", pesan(0))

            Isi(f, "txtNama", "Budi")
            ' No band or mode is passed here; the duplicate message below shows the QSO was stored
            ' as 40M SSB.
            LogQso(f, "YB3AAA")
            Assert.Equal({"YB3AAA"}, Kolom(f, "Callsign"))
            Assert.Equal("Budi", Kolom(f, "Nama")(0))
            Assert.Equal("QSO: 1", Status(f, "lblTotalQsoNilai"))
            ' After logging, the callsign and name boxes are cleared for the next contact.
            Assert.Equal("", Ambil(Of TextBox)(f, "txtCallsign").Text)
            Assert.Equal("", Ambil(Of TextBox)(f, "txtNama").Text)

            ' The same callsign, band, mode and date triggers a prompt; No keeps the grid at one
            ' row, and Yes logs the duplicate anyway.
            pesan = DenganDialog(Sub() LogQso(f, "YB3AAA"), Tekan("No"))
            Assert.StartsWith("QSO Duplikat Terdeteksi: QSO dengan YB3AAA di band 40M mode SSB", pesan(0))
            Assert.Equal(1, Grid(f).Rows.Count)
            DenganDialog(Sub() LogQso(f, "YB3AAA"), Tekan("Yes"))
            Assert.Equal(2, Grid(f).Rows.Count)

            ' Enter di kotak input mencatat seperti tombolnya.
            Dim txt = Ambil(Of TextBox)(f, "txtCallsign")
            txt.Text = "YB3BBB"
            ' Calls the key handler directly with an Enter key.
            Panggil(f, "InputEnter_KeyDown", txt, New KeyEventArgs(Keys.Enter))
            Assert.Equal({"YB3BBB", "YB3AAA", "YB3AAA"}, Kolom(f, "Callsign"))
            ' The unique callsign count is 2 for three rows because YB3AAA appears twice.
            Assert.Equal("Callsign: 2", Status(f, "lblCallsignUnikNilai"))
        End Using
    End Sub

    <Fact>
    Public Sub CekDuplikat_HanyaCallBandModeTanggalYangSamaDiKegiatanItu()
        Siapkan()
        ' Each assertion below changes one of callsign, band, mode, date or activity compared with
        ' the stored QSO.
        Dim id = CInt(Database.InsertKegiatan("Uji Duplikat", "", "", ""))
        Database.TambahQSO(id, "YB3DUP", "40M", "7.130", "SSB", "2026-02-01", "10:00:00", "59", "59", "", "", "")
        ' The callsign is padded and lowercase yet still matches, so the check trims and ignores
        ' case; a match returns the stored row, here read for its time.
        Assert.Equal("10:00:00", Database.CekDuplikatQSO(id, " yb3dup ", "40M", "SSB", "2026-02-01")("WaktuUTC"))
        Assert.Null(Database.CekDuplikatQSO(id, "YB3DUP", "20M", "SSB", "2026-02-01"))
        Assert.Null(Database.CekDuplikatQSO(id, "YB3DUP", "40M", "CW", "2026-02-01"))
        Assert.Null(Database.CekDuplikatQSO(id, "YB3DUP", "40M", "SSB", "2026-02-02"))
        ' The same QSO looked up under a different activity id is not a duplicate.
        Assert.Null(Database.CekDuplikatQSO(id + 1000, "YB3DUP", "40M", "SSB", "2026-02-01"))
        ' Removes the test activity together with its QSO.
        Database.DeleteKegiatan(id)
    End Sub

    <Fact>
    Public Sub EditQso_KlikGandaLaluUpdate()
        Using f = BukaLog("Uji Edit")
            Isi(f, "txtNama", "Ani")
            LogQso(f, "YB4AAA")
            ' Nama di callbook berbeda: memuat QSO tidak boleh memicu pencarian yang menimpanya.
            Database.SimpanCallbook("YB4AAA", "Budi", "Bali", "")
            ' Double-clicking row 0 loads that QSO into the input boxes and switches the button to
            ' update mode.
            Panggil(Grid(f), "OnCellDoubleClick", New DataGridViewCellEventArgs(0, 0))
            Assert.Equal("YB4AAA", Ambil(Of TextBox)(f, "txtCallsign").Text)
            ' Pompa keeps the UI running for up to 800 ms waiting for the name to change; False
            ' means it stayed "Ani", so loading the QSO did not trigger a callbook lookup.
            Assert.False(Pompa(Function() Ambil(Of TextBox)(f, "txtNama").Text <> "Ani", 800))
            Assert.Equal("💾 Update QSO", Ambil(Of Button)(f, "btnLogQSO").Text)
            Isi(f, "txtNama", "Siti")
            Ambil(Of ComboBox)(f, "cboMode").SelectedItem = "CW"
            ' In update mode the button rewrites the loaded QSO: the grid still has one row, now
            ' with the new name and mode, and the button returns to logging.
            Klik(f, "btnLogQSO")
            Assert.Equal({"Siti"}, Kolom(f, "Nama"))
            Assert.Equal({"CW"}, Kolom(f, "Mode"))
            Assert.Equal("+ Log QSO", Ambil(Of Button)(f, "btnLogQSO").Text)
        End Using
    End Sub

    <Fact>
    Public Sub HapusQso_SatuLaluSemuaSetelahDitanya()
        ' A second activity with its own QSO shows that deleting everything here leaves other
        ' activities' QSOs alone.
        Using lain = BukaLog("Uji Hapus Lain"), f = BukaLog("Uji Hapus")
            LogQso(lain, "YB5LAIN")
            LogQso(f, "YB5AAA") : LogQso(f, "YB5BBB") : LogQso(f, "YB5CCC")
            ' Row 1 is YB5BBB, since the grid is newest first: CCC, BBB, AAA.
            PilihBaris(Grid(f), 1)
            DenganDialog(Sub() Panggil(f, "HapusQsoTerpilih", Nothing, EventArgs.Empty), Tekan("Yes"))
            Assert.Equal({"YB5CCC", "YB5AAA"}, Kolom(f, "Callsign"))

            ' No cancels the bulk delete; Yes removes only this activity's QSOs.
            DenganDialog(Sub() Panggil(f, "btnHapusSemua_Click", Nothing, EventArgs.Empty), Tekan("No"))
            Assert.Equal(2, Grid(f).Rows.Count)
            DenganDialog(Sub() Panggil(f, "btnHapusSemua_Click", Nothing, EventArgs.Empty), Tekan("Yes"))
            Assert.Equal(0, Grid(f).Rows.Count)
            Assert.Equal("QSO: 0", Status(f, "lblTotalQsoNilai"))
            Assert.Equal({"YB5LAIN"}, Kolom(lain, "Callsign"))
        End Using
    End Sub

    <Fact>
    Public Sub Filter_CallsignBandDanMode()
        Using f = BukaLog("Uji Filter")
            ' Three QSOs spanning two prefixes, two bands and two modes, so each filter narrows
            ' the list differently.
            LogQso(f, "YB6AAA", "40M", "SSB") : LogQso(f, "YB6BBB", "20M", "CW") : LogQso(f, "YC6CCC", "40M", "CW")
            ' "yb6" in lowercase still matches, leaving out YC6CCC.
            Isi(f, "txtCari", "yb6")
            Assert.Equal({"YB6BBB", "YB6AAA"}, Kolom(f, "Callsign"))
            Isi(f, "txtCari", "")
            Ambil(Of ComboBox)(f, "cboFilterBand").SelectedItem = "40M"
            Assert.Equal({"YC6CCC", "YB6AAA"}, Kolom(f, "Callsign"))
            Ambil(Of ComboBox)(f, "cboFilterMode").SelectedItem = "CW"
            Assert.Equal({"YC6CCC"}, Kolom(f, "Callsign"))
            ' Index 0 of the band filter shows all bands, while the mode filter stays on CW.
            Ambil(Of ComboBox)(f, "cboFilterBand").SelectedIndex = 0
            Assert.Equal({"YC6CCC", "YB6BBB"}, Kolom(f, "Callsign"))
        End Using
    End Sub

    <Fact>
    Public Sub BantuanInput_CallsignDibersihkan_Dupe_Suffix_Frekuensi_Waktu_Bersihkan()
        Using f = BukaLog("Uji Bantuan")
            Dim txt = Ambil(Of TextBox)(f, "txtCallsign")
            Dim riwayat = Ambil(Of Label)(f, "lblRiwayat")
            ' Text is cleaned as it is set: lowercase becomes uppercase and "/" and "-" are
            ' removed, giving YD1ABC.
            txt.Text = "yd1/abc-"
            Assert.Equal("YD1ABC", txt.Text)
            ' No history line appears for a callsign never logged in this activity.
            Assert.Equal("", riwayat.Text)
            LogQso(f, "YB7AAA", "20M", "CW")
            ' A callsign already logged shows a DUPE hint with its band, mode and QSO count.
            txt.Text = "YB7AAA"
            Assert.StartsWith("🔁 DUPE 20M CW (", riwayat.Text)
            Assert.EndsWith(" • 1x QSO", riwayat.Text)

            ' Mode SFX: suffix diketik dulu, kursor pindah ke depan untuk prefix.
            Klik(f, "btnBersihkan")
            Panggil(f, "lblSuffix_Click", Nothing, EventArgs.Empty)
            Assert.Equal("SFX ON", Ambil(Of Label)(f, "lblSuffix").Text)
            ' With suffix mode on, each appended character stays in the box while the caret
            ' returns to position 0, so the prefix typed next goes in front.
            txt.AppendText("A") : txt.AppendText("B") : txt.AppendText("C")
            Assert.Equal(0, txt.SelectionStart)
            Assert.Equal("Mode Suffix: suffix ABC tercatat, sekarang ketik prefix.", Status(f, "lblStatus"))
            ' Inserting at position 0 puts YB7 before ABC.
            txt.SelectedText = "YB7"
            Assert.Equal("YB7ABC", txt.Text)
            Panggil(f, "lblSuffix_Click", Nothing, EventArgs.Empty)
            Assert.Equal("SFX OFF", Ambil(Of Label)(f, "lblSuffix").Text)

            ' Frekuensi dari band + mode; mode tanpa tabel memakai FT8 band itu.
            Dim band = Ambil(Of ComboBox)(f, "cboBand"), mode = Ambil(Of ComboBox)(f, "cboMode")
            ' 15M CW gives 21.020 from the band-and-mode table.
            band.SelectedItem = "15M" : mode.SelectedItem = "CW"
            Assert.Equal("21.020", Ambil(Of TextBox)(f, "txtFreq").Text)
            band.SelectedItem = "30M" : mode.SelectedItem = "SSB"
            Assert.Equal("10.136", Ambil(Of TextBox)(f, "txtFreq").Text)

            Dim waktu = Ambil(Of DateTimePicker)(f, "dtpWaktu")
            ' Set far in the past so the button's effect is visible.
            waktu.Value = New DateTime(2020, 1, 1)
            Klik(f, "btnWaktuSekarang")
            ' The picker must hold the current UTC time, within a few seconds of the test clock.
            Assert.InRange((DateTime.UtcNow - waktu.Value).TotalSeconds, -1, 5)

            Isi(f, "txtNama", "Budi") : Isi(f, "txtRSTSent", "55")
            ' Clear empties the callsign and name boxes and resets RST sent to 59.
            Klik(f, "btnBersihkan")
            Assert.Equal("", txt.Text & Ambil(Of TextBox)(f, "txtNama").Text)
            Assert.Equal("59", Ambil(Of TextBox)(f, "txtRSTSent").Text)
        End Using
    End Sub

    <Fact>
    Public Sub Koneksi_OnlineKeHostSetelan_OfflinePaksa()
        Using f = BukaLog("Uji Koneksi")
            ' Waits until the periodic check reports the configured host as reachable.
            Tunggu(Function() Status(f, "lblKoneksi") = "● Online")
            ' Forcing offline updates the label at once and stops the connection timer.
            Ambil(Of CheckBox)(f, "chkModeOffline").Checked = True
            Assert.Equal("● Offline (paksa)", Status(f, "lblKoneksi"))
            Assert.False(Ambil(Of Timer)(f, "timerKoneksi").Enabled)
        End Using
    End Sub
End Class
