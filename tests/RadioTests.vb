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
            radio.SelectedItem = PresetRadio.Cari("Yaesu FT-450 / FT-450D")
            Assert.Equal({"4800", "2"}, {Ambil(Of ComboBox)(f, "cboBaud").Text, Ambil(Of ComboBox)(f, "cboStop").Text})
            Assert.True(Ambil(Of CheckBox)(f, "chkRts").Checked)
            Assert.False(Ambil(Of TextBox)(f, "txtAlamatRadio").Enabled)
            radio.SelectedItem = PresetRadio.Cari("Icom IC-7300")
            Assert.Equal({"115200", "1", "94"}, {Ambil(Of ComboBox)(f, "cboBaud").Text, Ambil(Of ComboBox)(f, "cboStop").Text, Ambil(Of TextBox)(f, "txtAlamatRadio").Text})
            Assert.Equal(IO.Ports.SerialPort.GetPortNames().Length, port.Items.Count)

            port.Items.Clear()
            Dim pesan = DenganDialog(Sub() Klik(f, "btnSimpan"), Tekan("OK"))
            Assert.StartsWith("Pengaturan Radio: Tidak ada port COM yang dipilih.", pesan(0))
            port.Items.Add("/dev/ttyUSB9") : port.SelectedIndex = 0
            Isi(f, "txtAlamatRadio", "ZZ")
            pesan = DenganDialog(Sub() Klik(f, "btnSimpan"), Tekan("OK"))
            Assert.Equal("Pengaturan Radio: Alamat radio / PC harus 2 digit hex, contoh 5E dan E0.", pesan(0))
            Assert.False(File.Exists(FileRadio))

            Isi(f, "txtAlamatRadio", "96")
            Klik(f, "btnSimpan")
            Assert.Equal(DialogResult.OK, f.DialogResult)
        End Using
        Dim m = RadioSetting.Muat()
        Assert.Equal({"Icom IC-7300", "/dev/ttyUSB9", "115200", "96"}, {m.NamaRadio, m.PortName, m.BaudRate.ToString(), m.AlamatRadio.ToString("X2")})
        File.Delete(FileRadio)
    End Sub

    <Fact>
    Public Sub RadioCfg_NilaiSalahMemakaiBawaan()
        Siapkan()
        Directory.CreateDirectory(Path.GetDirectoryName(FileRadio))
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
End Class
