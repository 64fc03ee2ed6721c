''' <summary>
''' Tests the radio settings dialog, how radio.cfg is read back, and the live radio link in the log
''' form. Serial ports are pty pairs made by socat under FolderUji, and the form's private controls
''' and fields are reached by name through Ambil. Each test that saves radio.cfg deletes it
''' afterwards, so the next test starts from defaults.
''' </summary>
Public Class RadioTests

    Private Shared ReadOnly Property FileRadio As String
        Get
            Return Path.Combine(FolderUji, "SYRENIXLogger", "radio.cfg")
        End Get
    End Property

    <Fact>
    Public Sub PengaturanRadio_PresetMengisi_AlamatSalahDanTanpaPortDitolak_Disimpan()
        Siapkan()
        Dim s As New RadioSetting()
        Using f As New FormPengaturanRadio(s)
            f.Show()
            Dim radio = Ambil(Of ComboBox)(f, "cboRadio"), port = Ambil(Of ComboBox)(f, "cboPort")
            ' Choosing a preset must fill baud, stop bits and RTS. A Yaesu preset disables the
            ' address box, and Icom IC-7300 fills address 94.
            radio.SelectedItem = PresetRadio.Cari("Yaesu FT-450 / FT-450D")
            Assert.Equal({"4800", "2"}, {Ambil(Of ComboBox)(f, "cboBaud").Text, Ambil(Of ComboBox)(f, "cboStop").Text})
            Assert.True(Ambil(Of CheckBox)(f, "chkRts").Checked)
            Assert.False(Ambil(Of TextBox)(f, "txtAlamatRadio").Enabled)
            radio.SelectedItem = PresetRadio.Cari("Icom IC-7300")
            Assert.Equal({"115200", "1", "94"}, {Ambil(Of ComboBox)(f, "cboBaud").Text, Ambil(Of ComboBox)(f, "cboStop").Text, Ambil(Of TextBox)(f, "txtAlamatRadio").Text})
            ' The port list is compared with the distinct system port names, so duplicate names
            ' reported by the OS appear once.
            Assert.Equal(IO.Ports.SerialPort.GetPortNames().Distinct().Count(), port.Items.Count)

            ' With no port in the list, saving must stop at the port check before the address is
            ' checked.
            port.Items.Clear()
            Dim pesan = DenganDialog(Sub() Klik(f, "btnSimpan"), Tekan("OK"))
            Assert.StartsWith("Pengaturan Radio: Tidak ada port COM yang dipilih.", pesan(0))
            port.Items.Add("/dev/ttyUSB9") : port.SelectedIndex = 0
            Isi(f, "txtAlamatRadio", "ZZ")
            pesan = DenganDialog(Sub() Klik(f, "btnSimpan"), Tekan("OK"))
            ' An invalid address such as ZZ is rejected before anything is written, so radio.cfg
            ' must still be absent.
            Assert.Equal("Pengaturan Radio: Alamat radio / PC harus 2 digit hex, contoh 5E dan E0.", pesan(0))
            Assert.False(File.Exists(FileRadio))

            Isi(f, "txtAlamatRadio", "96")
            Klik(f, "btnSimpan")
            Assert.Equal(DialogResult.OK, f.DialogResult)
        End Using
        ' A fresh Muat must return exactly what the dialog saved. The address is compared as
        ' two-digit uppercase hex, so 96 round-trips as 96.
        Dim m = RadioSetting.Muat()
        Assert.Equal({"Icom IC-7300", "/dev/ttyUSB9", "115200", "96"}, {m.NamaRadio, m.PortName, m.BaudRate.ToString(), m.AlamatRadio.ToString("X2")})
        File.Delete(FileRadio)
    End Sub

    <Fact>
    Public Sub RadioCfg_NilaiSalahMemakaiBawaan()
        Siapkan()
        Directory.CreateDirectory(Path.GetDirectoryName(FileRadio))
        ' Each line is a bad or edge-case value. The assertions below expect defaults for Baud -5,
        ' StopBit 0, Polling abc and AlamatRadio 0x70, and expect lowercase e1 to be accepted as
        ' E1.
        File.WriteAllLines(FileRadio, {"Protokol=2", "Baud=-5", "StopBit=0", "AlamatRadio=0x70", "AlamatPc=e1",
                                       "Polling=abc", "ModeIkutRadio=true", "Dtr=1", "=x", "Port=/dev/ttyS0=a"})
        Dim s = RadioSetting.Muat()
        File.Delete(FileRadio)
        Assert.Equal(ProtokolRadio.Kenwood, s.Protokol)
        Assert.Equal({9600, 1, 500}, {s.BaudRate, s.StopBit, s.PollingMs})
        Assert.Equal({&H5E, &HE1}, {CInt(s.AlamatRadio), CInt(s.AlamatPc)})
        Assert.False(s.ModeIkutRadio)
        Assert.True(s.Dtr)
        Assert.Equal("/dev/ttyS0=a", s.PortName)
    End Sub

    ' socat membuat pty (port radio) bertaut di FolderUji dan menyambungkannya ke ujung lain.
    Private Shared Function Pty(nama As String, ujungLain As String) As Process
        Siapkan()
        Dim link = Path.Combine(FolderUji, nama)
        Dim p = Process.Start("socat", "pty,raw,echo=0,link=" & link & " " & ujungLain)
        ' socat creates the link asynchronously, so callers must not open the port until the link
        ' file exists.
        Tunggu(Function() File.Exists(link))
        Return p
    End Function

    Private Shared Function RadioStandIn(nama As String, protokol As String) As Process
        ' The other end of the pty runs StandIn.exe under mono with the arguments radio, the
        ' protocol name and 5E.
        Return Pty(nama, "EXEC:""mono " & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StandIn.exe") & " radio " & protokol & " 5E""")
    End Function

    ' Pengaturan radio tersimpan (radio.cfg) lalu jendela log dibuka dan radio dihubungkan, lewat
    ' tombolnya atau otomatis saat mulai.
    Private Shared Function HubungkanLog(kegiatan As String, preset As String, port As String, Optional otomatis As Boolean = False) As Form1
        Dim p = PresetRadio.Cari(preset)
        Dim s As New RadioSetting() With {.NamaRadio = p.Nama, .Protokol = p.Protokol, .PortName = Path.Combine(FolderUji, port),
                                          .BaudRate = p.Baud, .DigitFrek = p.DigitFrek, .PollingMs = 250, .AutoConnect = otomatis}
        ' The settings must be saved before BukaLog, because the form reads radio.cfg when it
        ' opens.
        s.Simpan()
        Dim f = BukaLog(kegiatan)
        If Not otomatis Then Klik(f, "btnRadio")
        ' The button caption is the check that the connection is up, for both the manual and the
        ' automatic path.
        Assert.Equal("⏏ Putuskan Radio", Ambil(Of Button)(f, "btnRadio").Text)
        Return f
    End Function

    ' LCD dari laporan radio: form menulis LCD sendiri saat mengirim, lalu 1,5 s hanya radio yang
    ' mengisinya; "" sebelum beberapa poll sesudah jeda itu lewat.
    Private Shared Function Lcd(f As Form1) As String
        ' The extra 800 ms past the form's ignore deadline allows about three 250 ms polls, so the
        ' label reflects a radio report rather than the form's own write.
        If DateTime.Now < Ambil(Of DateTime)(f, "abaikanRadioSampai").AddMilliseconds(800) Then Return ""
        Return Ambil(Of Label)(f, "lblLcdFreq").Text & " " & Ambil(Of Label)(f, "lblLcdMode").Text
    End Function

    <Theory>
    <InlineData("Icom IC-718", "civ", False)>
    <InlineData("Yaesu FT-450 / FT-450D", "yaesu", True)>
    Public Sub Radio_HubungkanFormIkutRadio_FormMengaturRadio_Putuskan(preset As String, protokol As String, otomatis As Boolean)
        ' One case connects by button (IC-718, CI-V) and the other connects automatically (FT-450,
        ' Yaesu), with the same expectations for both.
        Dim radio = RadioStandIn("tty-" & protokol, protokol)
        Try
            Using f = HubungkanLog("Uji Radio " & protokol, preset, "tty-" & protokol, otomatis)
                ' 14.074.000 USB is the first report the test expects from the other end. The form
                ' then derives band 20M, frequency 14.074 and mode SSB from it.
                Tunggu(Function() Lcd(f) = "14.074.000 USB")
                Assert.Equal({"20M", "14.074", "SSB"}, {Ambil(Of ComboBox)(f, "cboBand").Text, Ambil(Of TextBox)(f, "txtFreq").Text, Ambil(Of ComboBox)(f, "cboMode").Text})
                Assert.StartsWith("Terhubung · ", Ambil(Of Label)(f, "lblRadioStatus").Text)

                ' Band dan mode dari form dikirim ke radio; yang dilaporkan radio kemudian sama.
                Ambil(Of ComboBox)(f, "cboBand").SelectedItem = "40M"
                Tunggu(Function() Lcd(f) = "7.130.000 LSB")
                Ambil(Of ComboBox)(f, "cboMode").SelectedItem = "CW"
                Tunggu(Function() Lcd(f) = "7.020.000 CW")
                Dim freq = Ambil(Of TextBox)(f, "txtFreq")
                ' Moving focus away from the frequency box is what sends the typed value. The box
                ' then shows it rounded to three decimals, so 7.0255 becomes 7.026 while the LCD
                ' keeps 7.025.500.
                freq.Focus() : freq.Text = "7.0255"
                Ambil(Of TextBox)(f, "txtRSTSent").Focus()
                Tunggu(Function() Lcd(f) = "7.025.500 CW")
                Assert.Equal("7.026", freq.Text)

                Klik(f, "btnRadio")
                ' Disconnecting resets the LCD to dashes at once, stops the poll timer, and shows
                ' the port as not connected.
                Assert.Equal("--.---.--- ---", Lcd(f))
                Assert.False(Ambil(Of Timer)(f, "tmrRadio").Enabled)
                Assert.Equal("Belum terhubung · " & Path.Combine(FolderUji, "tty-" & protokol), Ambil(Of Label)(f, "lblRadioStatus").Text)
                f.Close()
            End Using
        Finally
            ' Runs even when an assertion fails, so the socat process and radio.cfg never leak
            ' into later tests.
            radio.Kill()
            File.Delete(Path.Combine(FolderUji, "SYRENIXLogger", "radio.cfg"))
        End Try
    End Sub

    <Fact>
    Public Sub Diagnosa_PortDiamTidakAdaData_AlamatCivLainDilaporkan()
        Dim lawan = Path.Combine(FolderUji, "tty-lawan")
        ' Here the far end is a second pty (tty-lawan) that the test opens itself, so it can stay
        ' silent or write raw bytes.
        Dim garis = Pty("tty-diam", "pty,raw,echo=0,link=" & lawan)
        Try
            Tunggu(Function() File.Exists(lawan))
            Using f = HubungkanLog("Uji Diagnosa", "Icom IC-718", "tty-diam"), ujung As New FileStream(lawan, FileMode.Open, FileAccess.ReadWrite)
                Dim status = Ambil(Of Label)(f, "lblRadioStatus")
                Dim bar = Ambil(Of ToolStripStatusLabel)(f, "lblStatus")
                ' With nothing written to tty-lawan, the form must report that no data arrived at
                ' all.
                Tunggu(Function() status.Text.EndsWith(": Tidak ada data"))
                Assert.StartsWith("Radio: tidak ada data sama sekali dari " & Path.Combine(FolderUji, "tty-diam"), bar.Text)

                ' Jawaban frekuensi dari radio beralamat 94, padahal setelan 5E.
                Dim bingkai = New Integer() {&HFE, &HFE, &HE0, &H94, &H3, 0, 0, &H13, 7, 0, &HFD}.Select(Function(b) CByte(b)).ToArray()
                ujung.Write(bingkai, 0, bingkai.Length) : ujung.Flush()
                Tunggu(Function() status.Text.EndsWith(": Radio di alamat 94?"))
                Assert.StartsWith("Radio: terdeteksi perangkat CI-V dengan alamat 94, tapi di ⚙ tertulis 5E.", bar.Text)
                ' The frame is not taken as a frequency because its address differs from the
                ' configured one, so the LCD stays at dashes.
                Assert.Equal("--.---.---", Ambil(Of Label)(f, "lblLcdFreq").Text)
                f.Close()
            End Using
        Finally
            garis.Kill()
            File.Delete(Path.Combine(FolderUji, "SYRENIXLogger", "radio.cfg"))
        End Try
    End Sub

    <Fact>
    Public Sub RadioCat_TandaTanyaBerartiDitolak_JawabanTerpotongDigabung()
        Dim r As New RadioCat()
        ' SiapkanUji sets up the parser with settings only, so bytes are fed straight into
        ' ProsesByte without a port.
        r.SiapkanUji(New RadioSetting() With {.Protokol = ProtokolRadio.YaesuCat})
        Dim frek As Long = 0
        AddHandler r.FrekuensiDiterima, Sub(hz) frek = hz
        Dim terima = Sub(t As String) r.ProsesByte(Text.Encoding.ASCII.GetBytes(t), t.Length)
        ' A bare ?; counts as a rejection: TerakhirDitolak becomes recent while TerakhirRespon
        ' stays at MinValue.
        terima("?;")
        Assert.InRange((DateTime.Now - r.TerakhirDitolak).TotalSeconds, 0, 2)
        Assert.Equal(DateTime.MinValue, r.TerakhirRespon)
        ' A partial answer must be buffered without raising the event. The second part completes
        ' FA00014074000;, which yields 14074000 Hz and sets TerakhirRespon.
        terima("FA0001407")
        Assert.Equal(0, frek)
        terima("4000;")
        Assert.Equal(14074000, frek)
        Assert.NotEqual(DateTime.MinValue, r.TerakhirRespon)
    End Sub
End Class
