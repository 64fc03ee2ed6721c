' Dialog that edits the RadioSetting passed to the constructor. The constructor builds every
' control in code with Susun, then loads the stored values with IsiDariSetting. While loading, the
' sedangIsi flag stops the radio-preset handler from replacing stored values with preset defaults;
' outside loading, picking a preset fills in baud, stop bit, Icom addresses, DTR and RTS. Simpan
' validates the port and the hex addresses, writes all fields back, persists them and closes with
' OK. Batal closes with Cancel and leaves the setting untouched.
Imports System.Globalization
Imports System.IO.Ports

Public Class FormPengaturanRadio

    Private ReadOnly warnaAksen As Color = Color.FromArgb(41, 128, 185)
    Private ReadOnly warnaTombol As Color = Color.FromArgb(174, 214, 241)
    Private ReadOnly warnaTombolHover As Color = Color.FromArgb(133, 193, 233)
    Private ReadOnly warnaTeksGelap As Color = Color.FromArgb(21, 67, 96)
    Private ReadOnly fontLabel As New Font("Segoe UI", 8, FontStyle.Regular)

    ''' <summary>
    ''' btnSimpan_Click writes the chosen values into this object and then calls its Simpan.
    ''' </summary>
    Private ReadOnly setting As RadioSetting
    ''' <summary>
    ''' True only while IsiDariSetting runs. cboRadio_SelectedIndexChanged checks it, so selecting
    ''' the stored radio does not overwrite the stored baud, stop bit, addresses, DTR and RTS with
    ''' the preset's values.
    ''' </summary>
    Private sedangIsi As Boolean = False

    ' Pilihan polling radio yang bisa dipilih (ms) + teks tampilannya.
    Private ReadOnly pollingNilai() As Integer = {250, 500, 1000, 2000}
    ''' <summary>
    ''' Paired with pollingNilai by index: combo item i shows pollingTeks(i) and saves
    ''' pollingNilai(i), so both arrays must keep the same length and order.
    ''' </summary>
    Private ReadOnly pollingTeks() As String = _
        {"Tiap 0,25 detik", "Tiap 0,5 detik", "Tiap 1 detik", "Tiap 2 detik"}

    ''' <summary>
    ''' Susun must run before IsiDariSetting, because loading selects items in combos that Susun
    ''' fills and fires the handler that Susun attaches.
    ''' </summary>
    Public Sub New(s As RadioSetting)
        setting = s
        Me.Text = "Pengaturan Radio (CAT)"
        Me.AutoScaleMode = AutoScaleMode.None
        Me.ClientSize = New Size(470, 440)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Font = New Font("Segoe UI", 9)
        Me.BackColor = Color.FromArgb(235, 244, 253)
        ' Ikon jendela sama dengan jendela utama.
        IkonSyrenix.Pasang(Me)
        Susun()
        IsiDariSetting()
    End Sub

    Private Sub GayaTombol(btn As Button)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderColor = warnaAksen
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.MouseOverBackColor = warnaTombolHover
        btn.BackColor = warnaTombol
        btn.ForeColor = warnaTeksGelap
        btn.Cursor = Cursors.Hand
    End Sub

    ' Pasangan label + kontrolnya (dua baris: judul kecil, lalu kotak input).
    Private Sub TambahField(label As String, ctrl As Control, left As Integer, top As Integer, width As Integer)
        Dim lbl As New Label With {
            .Text = label, .Left = left, .Top = top, .Width = width, .Height = 15,
            .ForeColor = Color.Gray, .Font = fontLabel
        }
        Me.Controls.Add(lbl)
        ' The input sits 17 px below the label top, just under the 15 px label.
        ctrl.Left = left : ctrl.Top = top + 17 : ctrl.Width = width
        Me.Controls.Add(ctrl)
    End Sub

    ' Pilihan RADIO dari daftar preset: masing-masing memberi baud
    ' & stop bit standar radio tsb, sehingga pengguna tidak perlu hafal.
    Private Sub Susun()
        cboRadio.DropDownStyle = ComboBoxStyle.DropDownList
        ' The items are PresetRadio objects themselves, so SelectedItem is read back with TryCast
        ' rather than as text.
        cboRadio.Items.AddRange(PresetRadio.Daftar)
        TambahField("RADIO", cboRadio, 15, 10, 440)
        AddHandler cboRadio.SelectedIndexChanged, AddressOf cboRadio_SelectedIndexChanged

        lblCatatanRadio.Left = 15 : lblCatatanRadio.Top = 54 : lblCatatanRadio.Width = 440 : lblCatatanRadio.Height = 30
        lblCatatanRadio.ForeColor = Color.FromArgb(230, 126, 34) : lblCatatanRadio.Font = fontLabel
        Me.Controls.Add(lblCatatanRadio)

        Dim baris0top As Integer = 88
        ' Baris 0: port COM + tombol segarkan (cari ulang kabel yang dicolok).
        cboPort.DropDownStyle = ComboBoxStyle.DropDownList
        TambahField("COM PORT", cboPort, 15, baris0top, 150)
        btnRefresh.Text = "⟳" : btnRefresh.Left = 170 : btnRefresh.Top = baris0top + 16
        btnRefresh.Width = 32 : btnRefresh.Height = 25
        GayaTombol(btnRefresh)
        Me.Controls.Add(btnRefresh)
        ' Convert.ToString returns an empty string when nothing is selected, so the rescan then
        ' falls back to the first port found.
        AddHandler btnRefresh.Click, Sub() IsiPort(Convert.ToString(cboPort.SelectedItem))
        Dim tip As New ToolTip
        tip.SetToolTip(btnRefresh, "Cari ulang port COM (mis. setelah kabel baru dicolok)")

        cboBaud.DropDownStyle = ComboBoxStyle.DropDownList
        cboBaud.Items.AddRange({"1200", "4800", "9600", "19200", "38400", "57600", "115200"})
        TambahField("BAUD RATE", cboBaud, 220, baris0top, 120)
        cboStop.DropDownStyle = ComboBoxStyle.DropDownList
        cboStop.Items.AddRange({"1", "2"})
        TambahField("STOP BIT", cboStop, 355, baris0top, 100)

        ' Baris berikutnya: alamat Icom (hanya relevan ketika pilihan radio Icom).
        Dim bcivtop As Integer = 138
        TambahField("ALAMAT RADIO (HEX, Icom)", txtAlamatRadio, 15, bcivtop, 140)
        TambahField("ALAMAT PC (HEX, Icom)", txtAlamatPc, 165, bcivtop, 120)
        txtAlamatRadio.CharacterCasing = CharacterCasing.Upper
        txtAlamatPc.CharacterCasing = CharacterCasing.Upper
        ' Two hex digits make one byte, which matches the Byte.TryParse check in btnSimpan_Click.
        txtAlamatRadio.MaxLength = 2 : txtAlamatPc.MaxLength = 2

        cboPolling.DropDownStyle = ComboBoxStyle.DropDownList
        cboPolling.Items.AddRange(pollingTeks)
        TambahField("POLLING", cboPolling, 300, bcivtop, 155)

        Dim optTop As Integer = 194
        ' Checkbox i gets caption opsiTeks(i), and each box is placed 24 px below the previous
        ' one. After the five boxes optTop is 194 + 5 × 24 = 314, so the info label starts at 318.
        Dim opsiSaluran() As CheckBox = {chkModeIkut, chkFormAtur, chkAuto, chkDtr, chkRts}
        Dim opsiTeks() As String = {
            "Mode di form ikut radio",
            "Band/Freq/Mode di form mengatur radio",
            "Hubungkan otomatis saat aplikasi dibuka",
            "Nyalakan DTR (untuk sebagian kabel USB)",
            "Nyalakan RTS (Yaesu: wajib bila menu CAT RTS = ON)"}
        For i As Integer = 0 To opsiSaluran.Length - 1
            opsiSaluran(i).Text = opsiTeks(i)
            opsiSaluran(i).Left = 15 : opsiSaluran(i).Top = optTop : opsiSaluran(i).AutoSize = True
            opsiSaluran(i).ForeColor = warnaTeksGelap
            Me.Controls.Add(opsiSaluran(i))
            optTop += 24
        Next

        Dim info As New Label With {
            .Text = "Baud rate harus sama dengan menu CAT / CI-V di radio. Port COM tidak bisa dipakai bersamaan dengan aplikasi lain (WSJT-X, N1MM, Flrig, dll).",
            .Left = 15, .Top = optTop + 4, .Width = 440, .Height = 34,
            .ForeColor = Color.Gray, .Font = fontLabel
        }
        Me.Controls.Add(info)

        btnSimpan.Text = "Simpan" : btnSimpan.Width = 100 : btnSimpan.Height = 30
        btnSimpan.Left = 355 : btnSimpan.Top = 398
        GayaTombol(btnSimpan) : btnSimpan.BackColor = warnaAksen : btnSimpan.ForeColor = Color.White
        btnSimpan.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        Me.Controls.Add(btnSimpan)
        AddHandler btnSimpan.Click, AddressOf btnSimpan_Click

        btnBatal.Text = "Batal" : btnBatal.Width = 90 : btnBatal.Height = 30
        ' Sits 8 px left of Simpan: 355 − 8 − 90 = 257.
        btnBatal.Left = btnSimpan.Left - 8 - btnBatal.Width : btnBatal.Top = 398
        ' Closing through this result skips btnSimpan_Click, so the setting object is not changed.
        btnBatal.DialogResult = DialogResult.Cancel
        GayaTombol(btnBatal)
        Me.Controls.Add(btnBatal)

        ' Enter triggers Simpan and Esc triggers Batal.
        Me.AcceptButton = btnSimpan
        Me.CancelButton = btnBatal
    End Sub

    ' Pasang baud tertentu di kombo (tambah dulu bila belum ada, mis. baud
    ' ekstrem radio tua yang tak termuat di preset).
    Private Sub PilihBaud(baud As Integer)
        Dim teks As String = baud.ToString()
        ' A baud missing from the list, for example a stored 2400, is appended at the end so that
        ' it can be selected.
        If Not cboBaud.Items.Contains(teks) Then cboBaud.Items.Add(teks)
        cboBaud.SelectedItem = teks
    End Sub

    Private Sub IsiDariSetting()
        sedangIsi = True
        Try
            ' This selection fires cboRadio_SelectedIndexChanged. Because sedangIsi is set, the
            ' handler only updates the note and the address boxes.
            cboRadio.SelectedItem = PresetRadio.Cari(setting.NamaRadio)
            IsiPort(setting.PortName)
            PilihBaud(setting.BaudRate)
            ' Any stored stop bit other than 2 is shown as 1.
            cboStop.SelectedItem = If(setting.StopBit = 2, "2", "1")
            ' X2 writes the byte as two uppercase hex digits, for example 94 becomes "5E".
            txtAlamatRadio.Text = setting.AlamatRadio.ToString("X2")
            txtAlamatPc.Text = setting.AlamatPc.ToString("X2")
            Dim idx As Integer = Array.IndexOf(pollingNilai, setting.PollingMs)
            ' A stored polling value not in pollingNilai, for example 750, falls back to index 1,
            ' which is 500 ms.
            cboPolling.SelectedIndex = If(idx >= 0, idx, 1)
            chkModeIkut.Checked = setting.ModeIkutRadio
            chkFormAtur.Checked = setting.FormAturRadio
            chkAuto.Checked = setting.AutoConnect
            chkDtr.Checked = setting.Dtr
            chkRts.Checked = setting.Rts
        Finally
            sedangIsi = False
        End Try
        ' Also called here because the change handler does not run when the selection did not
        ' actually change.
        AturKolomAlamat()
    End Sub

    Private Sub cboRadio_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim preset As PresetRadio = TryCast(cboRadio.SelectedItem, PresetRadio)
        If preset Is Nothing Then Return
        lblCatatanRadio.Text = preset.Catatan
        AturKolomAlamat()
        ' Saat form sedang diisi dari pengaturan tersimpan, nilai tersimpan
        ' tidak ditimpa oleh nilai preset.
        If sedangIsi Then Return
        PilihBaud(preset.Baud)
        cboStop.SelectedItem = If(preset.StopBit = 2, "2", "1")
        ' For non-Icom presets the address boxes keep their previous text, and AturKolomAlamat
        ' disables them.
        If preset.Protokol = ProtokolRadio.IcomCiv Then
            txtAlamatRadio.Text = preset.AlamatCiv.ToString("X2")
            ' The PC address is set to E0 for every Icom preset.
            txtAlamatPc.Text = "E0"
        End If
        chkDtr.Checked = preset.Dtr
        chkRts.Checked = preset.Rts
    End Sub

    ' Alamat Icom (CI-V) hanya relevan untuk radio Icom; untuk Yaesu/Kenwood
    ' (CAT teks) kotaknya dimatikan agar tak membingungkan.
    Private Sub AturKolomAlamat()
        Dim preset As PresetRadio = TryCast(cboRadio.SelectedItem, PresetRadio)
        ' With no preset selected the radio is treated as Icom, so the boxes stay enabled.
        Dim icom As Boolean = (preset Is Nothing) OrElse (preset.Protokol = ProtokolRadio.IcomCiv)
        txtAlamatRadio.Enabled = icom
        txtAlamatPc.Enabled = icom
    End Sub

    Private Shared Function NomorPort(nama As String) As Integer
        Dim n As Integer
        ' "COM12" gives 12. A name without the COM prefix or with a non-numeric remainder gives
        ' 9999, so it sorts after all numbered ports.
        If nama.StartsWith("COM", StringComparison.OrdinalIgnoreCase) AndAlso Integer.TryParse(nama.Substring(3), n) Then Return n
        Return 9999
    End Function

    ' Isi daftar port COM, urut menurut nomor port, lalu pilih port yang diminta.
    Private Sub IsiPort(pilih As String)
        cboPort.Items.Clear()
        ' Distinct drops duplicate names. The numeric sort below puts COM10 after COM9, where a
        ' text sort would put it after COM1.
        Dim daftar() As String = IO.Ports.SerialPort.GetPortNames().Distinct().ToArray()
        Array.Sort(daftar, Function(a, b) NomorPort(a).CompareTo(NomorPort(b)))
        For Each p As String In daftar
            cboPort.Items.Add(p)
        Next
        ' A requested port that is not currently present, for example a saved port whose cable is
        ' unplugged, is still added at the end so it can remain selected.
        If Not String.IsNullOrEmpty(pilih) AndAlso Not cboPort.Items.Contains(pilih) Then cboPort.Items.Add(pilih)
        If Not String.IsNullOrEmpty(pilih) AndAlso cboPort.Items.Contains(pilih) Then
            cboPort.SelectedItem = pilih
        ElseIf cboPort.Items.Count > 0 Then
            cboPort.SelectedIndex = 0
        End If
    End Sub

    Private Sub btnSimpan_Click(sender As Object, e As EventArgs)
        If cboPort.SelectedItem Is Nothing Then
            MessageBox.Show("Tidak ada port COM yang dipilih. Colok kabel CAT lalu klik tombol ⟳.", "Pengaturan Radio", MessageBoxButtons.OK, MessageBoxIcon.Exclamation) : Return
        End If

        Dim preset As PresetRadio = TryCast(cboRadio.SelectedItem, PresetRadio)
        ' Falls back to the first preset in the list.
        If preset Is Nothing Then preset = PresetRadio.Daftar(0)

        ' Starts from the stored addresses, so non-Icom presets save them unchanged.
        Dim addrRadio As Byte = setting.AlamatRadio
        Dim addrPc As Byte = setting.AlamatPc
        If preset.Protokol = ProtokolRadio.IcomCiv Then
            ' HexNumber parsing rejects empty or non-hex text. Both addresses must parse before
            ' anything is written to the setting.
            If Not Byte.TryParse(txtAlamatRadio.Text.Trim(), System.Globalization.NumberStyles.HexNumber, CultureInfo.InvariantCulture, addrRadio) OrElse
               Not Byte.TryParse(txtAlamatPc.Text.Trim(), System.Globalization.NumberStyles.HexNumber, CultureInfo.InvariantCulture, addrPc) Then
                MessageBox.Show("Alamat radio / PC harus 2 digit hex, contoh 5E dan E0.", "Pengaturan Radio", MessageBoxButtons.OK, MessageBoxIcon.Exclamation) : Return
            End If
        End If

        setting.NamaRadio = preset.Nama
        setting.Protokol = preset.Protokol
        setting.DigitFrek = preset.DigitFrek
        setting.PortName = Convert.ToString(cboPort.SelectedItem)
        setting.BaudRate = Integer.Parse(Convert.ToString(cboBaud.SelectedItem))
        setting.StopBit = If(Convert.ToString(cboStop.SelectedItem) = "2", 2, 1)
        setting.AlamatRadio = addrRadio
        setting.AlamatPc = addrPc
        ' Math.Max turns a missing selection (−1) into index 0, which saves 250 ms.
        setting.PollingMs = pollingNilai(Math.Max(0, cboPolling.SelectedIndex))
        setting.ModeIkutRadio = chkModeIkut.Checked
        setting.FormAturRadio = chkFormAtur.Checked
        setting.AutoConnect = chkAuto.Checked
        setting.Dtr = chkDtr.Checked
        setting.Rts = chkRts.Checked
        ' The setting is persisted before the dialog reports OK.
        setting.Simpan()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
