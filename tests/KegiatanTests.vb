''' <summary>
''' Covers the activity lifecycle. The picker dialog (Form3) creates, edits, deletes and opens
''' activities, and once an activity is open the logging form shows its header and asks before
''' exiting. The database rule that assigns QSOs with no activity is tested directly. Form3 tests
''' drive the grid by calling its cell handlers and read the chosen values back from its
''' KegiatanTerpilih properties. The last test deletes every activity first and cleans up
''' afterwards, since a leftover unassigned QSO would be taken over by a later activity.
''' </summary>
Public Class KegiatanTests

    Private Shared Function Label(f As Form1, nama As String) As String
        Return Ambil(Of Label)(f, nama).Text
    End Function

    <Fact>
    Public Sub Mulai_PemilihMembukaLogDenganHeader_JamDanKeluarBertanya()
        Using f = BukaLog("Uji Mulai")
            Assert.Equal("Uji Mulai", Label(f, "lblKegiatanNama"))
            ' The info line combines the activity's station callsign, operator and grid, separated
            ' by spaced middle dots.
            Assert.Equal("Stasiun: YB1ABC    ·    Operator: YD1OPR    ·    Grid: OI33", Label(f, "lblKegiatanInfo"))
            ' The UTC clock label shows hours, minutes and seconds.
            Assert.Matches("^UTC \d\d:\d\d:\d\d$", Label(f, "lblJamUtc"))

            ' Answering No keeps the form open; answering Yes below hides it.
            Dim pesan = DenganDialog(Sub() Klik(f, "btnKeluar"), Tekan("No"))
            Assert.Equal("Keluar: Keluar dari SYRENIX Logger?", pesan(0))
            Assert.True(f.Visible)
            DenganDialog(Sub() Klik(f, "btnKeluar"), Tekan("Yes"))
            Assert.False(f.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Mulai_PemilihDitutupTanpaPilihan_ProgramSelesai()
        Siapkan()
        Using f As New Form1()
            ' Showing the form opens the picker; closing the picker without a choice hides the
            ' form and leaves kegiatanId at -1.
            DenganDialog(Sub() f.Show(), Sub(d) d.Close())
            Assert.False(f.Visible)
            Assert.Equal(-1, Ambil(Of Integer)(f, "kegiatanId"))
        End Using
    End Sub

    <Fact>
    Public Sub Kegiatan_BuatUbahHapusBuka_NamaKosongDitolak()
        Siapkan()
        Using d As New Form3()
            d.Show()
            Dim dgv = Ambil(Of DataGridView)(d, "dgvKegiatan")
            Dim pesan = DenganDialog(Sub() Klik(d, "btnSimpan"), Tekan("OK"))
            Assert.Equal("Validasi: Nama kegiatan wajib diisi.", pesan(0))

            ' The name has surrounding spaces and the callsign is lowercase; finding the row by
            ' "Kegiatan A" with callsign "YB2AAA" shows both are normalized on save.
            Isi(d, "txtNama", "  Kegiatan A ") : Isi(d, "txtCallsignStasiun", "yb2aaa")
            Klik(d, "btnSimpan")
            ' Looks rows up by name each time, because indexes shift after saves and deletes; it
            ' returns Nothing when no row matches.
            Dim baris = Function(nama As String) dgv.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(r) CStr(r.Cells("NamaKegiatan").Value) = nama)
            Assert.Equal("YB2AAA", baris("Kegiatan A").Cells("CallsignStasiun").Value)
            Dim id = CInt(baris("Kegiatan A").Cells("Id").Value)
            ' One QSO is attached so the edit and delete steps can check the QSO count.
            Database.TambahQSO(id, "YB2QSO", "40M", "7.130", "SSB", "2026-01-01", "10:00:00", "59", "59", "", "", "")

            ' Ubah: klik baris mengisi kotak, Simpan menimpa kegiatan itu.
            Panggil(d, "dgvKegiatan_CellClick", dgv, New DataGridViewCellEventArgs(1, baris("Kegiatan A").Index))
            Assert.Equal("YB2AAA", Ambil(Of TextBox)(d, "txtCallsignStasiun").Text)
            Isi(d, "txtNama", "Kegiatan B")
            Klik(d, "btnSimpan")
            ' Renamed in place: the old name is gone, and the new row still counts the one QSO,
            ' read back as a Long.
            Assert.Null(baris("Kegiatan A"))
            Assert.Equal(1L, baris("Kegiatan B").Cells("JumlahQso").Value)

            ' Hapus bertanya dulu; Yes menghapus kegiatan beserta QSO-nya.
            PilihBaris(dgv, baris("Kegiatan B").Index)
            ' The confirmation names the activity and its QSO count; No leaves the activity in
            ' place.
            pesan = DenganDialog(Sub() Klik(d, "btnHapus"), Tekan("No"))
            Assert.Equal("Konfirmasi: Hapus kegiatan ""Kegiatan B"" beserta 1 QSO-nya? Tindakan ini tidak bisa dibatalkan.", pesan(0))
            Assert.NotNull(baris("Kegiatan B"))
            DenganDialog(Sub() Klik(d, "btnHapus"), Tekan("Yes"))
            Assert.Null(baris("Kegiatan B"))
            ' Deleting the activity also removes its QSOs.
            Assert.Equal(0, Database.AmbilSemuaQSO(id).Rows.Count)

            ' Buka dengan klik ganda.
            Isi(d, "txtNama", "Kegiatan C") : Isi(d, "txtGrid", "oi34")
            Klik(d, "btnSimpan")
            ' Double-clicking a row closes the picker with OK and exposes the chosen name and
            ' grid, with the grid uppercased.
            Panggil(dgv, "OnCellDoubleClick", New DataGridViewCellEventArgs(1, baris("Kegiatan C").Index))
            Assert.Equal(DialogResult.OK, d.DialogResult)
            Assert.Equal("Kegiatan C", d.KegiatanTerpilihNama)
            Assert.Equal("OI34", d.KegiatanTerpilihGrid)
        End Using
    End Sub

    <Fact>
    Public Sub InsertKegiatan_HanyaYangPertamaMengambilQsoTanpaKegiatan()
        Siapkan()
        ' Starts with no activities, so the first insert below really is the first one.
        For Each r As DataRow In Database.GetKegiatanList().Rows
            Database.DeleteKegiatan(CInt(r("Id")))
        Next
        ' This overload has no activity id and stores a QSO that belongs to no activity.
        Database.TambahQSO("YB5ORF", "40M", "7.130", "SSB", "2026-01-01", "10:00:00", "59", "59", "", "", "")
        Dim pertama = CInt(Database.InsertKegiatan("Pertama", "", "", ""))
        ' The first activity created takes over the unassigned QSO.
        Assert.Equal(1, Database.AmbilSemuaQSO(pertama).Rows.Count)

        Database.TambahQSO("YB5ORG", "40M", "7.130", "SSB", "2026-01-01", "10:00:00", "59", "59", "", "", "")
        Dim kedua = CInt(Database.InsertKegiatan("Kedua", "", "", ""))
        Assert.Equal(0, Database.AmbilSemuaQSO(kedua).Rows.Count)
        ' A later activity does not take over unassigned QSOs; this one stays under activity id 0.
        Assert.Equal(1, Database.AmbilSemuaQSO(0).Rows.Count)
        ' Bersihkan: QSO yatim terakhir tidak boleh diambil kegiatan uji berikutnya.
        Database.DeleteKegiatan(pertama) : Database.DeleteKegiatan(kedua)
        Database.PindahkanQsoTanpaKegiatan(-99)
    End Sub
End Class
