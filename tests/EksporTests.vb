''' <summary>
''' Checks ADIF export and import and Cabrillo export for the logging form (Form1). Two QSOs are
''' logged with fixed UTC dates and times and exported through the save dialog. The file is then
''' read back to check header fields, tag lengths and time order, and the import test loads the same
''' file into a second activity and compares grid rows. The Cabrillo tests cover the settings
''' dialog, which rejects a blank contest name, and the line format written by the private
''' TulisCabrillo method, which is fed a hand-built DataTable.
''' </summary>
Public Class EksporTests

    ''' <summary>
    ''' Joins nine columns of each row with "|" so a whole QSO compares as one string, in grid
    ''' order.
    ''' </summary>
    Private Shared Function Baris(f As Form1) As List(Of String)
        Return Grid(f).Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Join("|",
            {"Callsign", "Band", "Freq", "Mode", "TanggalUTC", "WaktuUTC", "RSTSent", "RSTRcvd", "Nama"}.Select(Function(k) CStr(r.Cells(k).Value)))).ToList()
    End Function

    ''' <summary>
    ''' Saves into the test folder; the result message must report exactly 2 QSOs, so call this only
    ''' after IsiDuaQso.
    ''' </summary>
    Private Shared Function Ekspor(f As Form1, nama As String) As String
        Dim jalur = Path.Combine(FolderUji, nama)
        Dim pesan = DenganDialog(Sub() Klik(f, "btnExportAdif"), PilihFile(jalur), Tekan("OK"))
        Assert.StartsWith("Export Berhasil: 2 QSO berhasil diekspor", pesan(1))
        Return jalur
    End Function

    ''' <summary>
    ''' The first QSO is logged at 05:06:07 and the second at 01:02:03 on the same date, so time
    ''' order is the reverse of logging order; the name contains Ñ to test non-ASCII length tags.
    ''' </summary>
    Private Shared Sub IsiDuaQso(f As Form1)
        Ambil(Of DateTimePicker)(f, "dtpTanggal").Value = New DateTime(2026, 3, 4)
        Ambil(Of DateTimePicker)(f, "dtpWaktu").Value = New DateTime(2026, 3, 4, 5, 6, 7)
        Isi(f, "txtNama", "Budi Ñ")
        LogQso(f, "YB8AAA", "20M", "CW")
        Ambil(Of DateTimePicker)(f, "dtpTanggal").Value = New DateTime(2026, 3, 4)
        Ambil(Of DateTimePicker)(f, "dtpWaktu").Value = New DateTime(2026, 3, 4, 1, 2, 3)
        LogQso(f, "YB8BBB", "40M", "SSB")
    End Sub

    <Fact>
    Public Sub EksporAdif_BerkasBerisiHeaderDanQsoUrutWaktu()
        Using f = BukaLog("Uji Ekspor")
            IsiDuaQso(f)
            Dim teks = File.ReadAllText(Ekspor(f, "ekspor.adi"))
            Assert.Contains("Logbook Name      : Uji Ekspor", teks)
            Assert.Contains("<EOH>", teks)
            ' Each tag length is the size of its value, for example <FREQ:5> for "7.130"; TIME_OFF
            ' repeats TIME_ON, and the band is written in lowercase as "40m".
            Assert.Contains("<QSO_DATE:8>20260304 <TIME_ON:6>010203 <TIME_OFF:6>010203 <CALL:6>YB8BBB <FREQ:5>7.130 <BAND:3>40m <MODE:3>SSB ", teks)
            ' "Budi Ñ" is six characters but is tagged 7, which matches its UTF-8 byte count
            ' because Ñ takes two bytes; an empty GRIDSQUARE is written with length 0.
            Assert.Contains("<STATION_CALLSIGN:6>YB1ABC <OPERATOR:6>YD1OPR <MY_GRIDSQUARE:4>OI33 <GRIDSQUARE:0> <NAME:7>Budi Ñ <EOR>", teks)
            ' YB8BBB (01:02:03) comes before YB8AAA (05:06:07) in the file, so the export orders
            ' QSOs by time, not by the order they were logged.
            Assert.True(teks.IndexOf("YB8BBB") < teks.IndexOf("YB8AAA"))
        End Using
    End Sub

    <Fact>
    Public Sub ImporAdif_BerkasEksporMasukKeKegiatanLain()
        ' Declared outside the Using blocks because the first form is disposed of before the
        ' second activity imports the file.
        Dim jalur As String, asal As List(Of String)
        Using f = BukaLog("Uji Impor Asal")
            IsiDuaQso(f)
            asal = Baris(f)
            jalur = Ekspor(f, "impor.adi")
        End Using
        Using f = BukaLog("Uji Impor")
            Dim pesan = DenganDialog(Sub() Klik(f, "btnImportAdif"), PilihFile(jalur), Tekan("OK"))
            Assert.Equal("Import Berhasil: 2 QSO berhasil diimpor dari file ADIF ke kegiatan ""Uji Impor"".", pesan(1))
            ' The imported grid is the reverse of the source grid; matching whole rows shows that
            ' date, time, RST and name survived the round trip.
            Assert.Equal(asal, Baris(f).AsEnumerable().Reverse())
            Assert.Equal("QSO: 2", Ambil(Of ToolStripStatusLabel)(f, "lblTotalQsoNilai").Text)
            ' Choosing a band filter re-reads the grid, leaving only the 40M QSO.
            Ambil(Of ComboBox)(f, "cboFilterBand").SelectedItem = "40M"
            Assert.Equal({"YB8BBB"}, Grid(f).Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("Callsign").Value)))
        End Using
    End Sub

    <Fact>
    Public Sub EksporCabrillo_SetelanDulu_NamaKontesKosongDitolak()
        Using f = BukaLog("Uji Cabrillo")
            LogQso(f, "YB8CAB", "20M", "CW")
            Dim jalur = Path.Combine(FolderUji, "kontes.log")
            ' Runs inside the Cabrillo settings dialog: the first TextBox is the contest name; a
            ' blank value is exported first to trigger the validation message, then a valid name
            ' is exported.
            Dim setelan = Sub(d As Form)
                              Dim kontes = CariKontrol(Of TextBox)(d).First()
                              Dim export = CariKontrol(Of Button)(d).First(Function(b) b.Text = "Export")
                              kontes.Text = " " : export.PerformClick()
                              kontes.Text = "CQ TEST" : export.PerformClick()
                          End Sub
            ' Dialog order is settings, validation message (text in pesan(1)), save-file picker,
            ' then result message.
            Dim pesan = DenganDialog(Sub() Klik(f, "btnExportCabrillo"), setelan, Tekan("OK"), PilihFile(jalur), Tekan("OK"))
            Assert.Equal("Export Cabrillo: Nama kontes wajib diisi.", pesan(1))
            Dim teks = File.ReadAllLines(jalur)
            Assert.Contains("CONTEST: CQ TEST", teks)
            Assert.Contains("CALLSIGN: YB1ABC", teks)
            Assert.Contains("GRID-LOCATOR: OI33", teks)
            ' The single 20M CW QSO appears with its frequency in kHz, 14020.
            Assert.Single(teks.Where(Function(l) l.StartsWith("QSO: 14020 CW ")))
            Assert.Equal("END-OF-LOG:", teks.Last())
        End Using
    End Sub

    <Fact>
    Public Sub Cabrillo_BarisQso_FrekuensiModeNomorUrutDanExchange()
        Using f = BukaLog("Uji Baris Cabrillo")
            ' Builds the input table by hand so TulisCabrillo runs without the database; the
            ' column names must match the ones it reads.
            Dim dt As New DataTable()
            For Each k In {"Callsign", "Band", "Freq", "Mode", "TanggalUTC", "WaktuUTC", "RSTSent", "RSTRcvd", "Provinsi"}
                dt.Columns.Add(k)
            Next
            dt.Rows.Add("yb1aaa", "20M", "14,074", "FT8", "2026-03-04", "10:20:30", "", "", "Jawa Barat")
            dt.Rows.Add("YB1BBB", "2M", "145.500", "FM", "2026-03-04", "09:00:00", "59", "57", "")
            dt.Rows.Add("YB1CCC", "40M", "", "RTTY", "2026-03-05", "08:05:59", "599", "599", "DKI")
            ' With these settings the sent exchange is a three-digit serial and the received
            ' exchange is the Provinsi value, as the expected lines show.
            Dim st As New SetelanCabrillo() With {.Contest = "uji", .ExchKirimNomorUrut = True, .ExchTerimaDari = 1}
            Dim jalur = Path.Combine(FolderUji, "baris.log")
            ' The returned value is the number of QSO lines written, 3 here.
            Assert.Equal(3, Panggil(f, "TulisCabrillo", dt, jalur, st))
            ' Worked cases: rows come out in date-time order (09:00 before 10:20 on the same day)
            ' and serials follow that order. "14,074" becomes 14074, 2M is written as 144 with FM
            ' as PH, and an empty Freq on 40M becomes 7000. FT8 maps to DG and RTTY to RY, and
            ' empty RST defaults to 59. Callsigns are uppercased, "Jawa Barat" loses its space and
            ' is uppercased, and seconds are dropped from the time.
            Assert.Equal({
                "QSO:   144 PH 2026-03-04 0900 YB1ABC         59 001    YB1BBB         57",
                "QSO: 14074 DG 2026-03-04 1020 YB1ABC         59 002    YB1AAA         59 JAWABARAT",
                "QSO:  7000 RY 2026-03-05 0805 YB1ABC        599 003    YB1CCC        599 DKI"},
                File.ReadAllLines(jalur).Where(Function(l) l.StartsWith("QSO:")))
        End Using
    End Sub
End Class
