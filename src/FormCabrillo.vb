' Provides a modal dialog that edits a SetelanCabrillo settings object before a Cabrillo export.
' The constructor keeps the caller's object, sets a fixed-size dialog look and the shared
' application icon, then calls Susun to build every control at fixed pixel positions and fill it
' from the settings. On Export, btnOk_Click checks that a contest name is given, writes all
' control values back into that same object and closes with DialogResult.OK. Batal closes with
' Cancel and leaves the object untouched.
Imports System.Drawing
Imports System.Windows.Forms

Public Class SetelanCabrillo
    ''' <summary>
    ''' Starts empty, and an export with an empty or blank contest name is refused in btnOk_Click.
    ''' </summary>
    Public Contest As String = ""
    Public KategoriOperator As String = "SINGLE-OP"
    Public KategoriBand As String = "ALL"
    Public KategoriMode As String = "SSB"
    Public KategoriPower As String = "LOW"
    Public ExchKirimNomorUrut As Boolean = False   ' False = kirim ExchKirim tetap
    Public ExchKirim As String = ""
    ''' <summary>
    ''' 0 means only RST, 1 takes the Provinsi column and 2 takes the Catatan column. When the form
    ''' loads, values outside 0–2 are clamped into that range.
    ''' </summary>
    Public ExchTerimaDari As Integer = 0           ' indeks cboExchTerima
    Public Nama As String = ""
    Public Alamat As String = ""
    Public Email As String = ""
End Class

Public Class FormCabrillo

    ''' <summary>
    ''' This is the caller's own instance, and btnOk_Click writes the edited values straight into
    ''' it.
    ''' </summary>
    Private ReadOnly st As SetelanCabrillo
    Private ReadOnly warnaAksen As Color = Color.FromArgb(41, 128, 185)
    Private ReadOnly warnaTombol As Color = Color.FromArgb(174, 214, 241)
    Private ReadOnly warnaTombolHover As Color = Color.FromArgb(133, 193, 233)
    Private ReadOnly warnaTeksGelap As Color = Color.FromArgb(21, 67, 96)
    Private ReadOnly fontLabel As New Font("Segoe UI", 8.0F, FontStyle.Regular)

    Public Sub New(setelan As SetelanCabrillo)
        st = setelan
        Text = "Export Cabrillo"
        ' Scaling is turned off so the hard-coded pixel positions in Susun stay as written.
        AutoScaleMode = AutoScaleMode.None
        ClientSize = New Size(470, 420)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        Font = New Font("Segoe UI", 9.0F)
        BackColor = Color.FromArgb(235, 244, 253)
        IkonSyrenix.Pasang(Me)
        Susun()
    End Sub

    ' Label kecil di atas kontrol
    Private Sub Field(label As String, ctrl As Control, left As Integer, top As Integer, width As Integer)
        ' Puts a 15 px label at the given top and the control 17 px below it. For example, top 60
        ' gives a label at y=60 and a combo at y=77. Rows here sit 48 px apart.
        Controls.Add(New Label() With {
            .Text = label, .Left = left, .Top = top, .Width = width, .Height = 15, .ForeColor = Color.Gray, .Font = fontLabel})
        ctrl.Left = left
        ctrl.Top = top + 17
        ctrl.Width = width
        Controls.Add(ctrl)
    End Sub

    ''' <summary>
    ''' With DropDownList the user cannot type free text. If pilih is not in the list, SelectedIndex
    ''' stays at -1 and falls back to the first item, so isi must not be empty.
    ''' </summary>
    Private Sub Combo(cbo As ComboBox, isi As String(), pilih As String)
        cbo.DropDownStyle = ComboBoxStyle.DropDownList
        cbo.Items.AddRange(isi)
        cbo.SelectedItem = pilih
        If cbo.SelectedIndex < 0 Then cbo.SelectedIndex = 0
    End Sub
    Private Sub GayaTombol(btn As Button)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderColor = warnaAksen
        btn.FlatAppearance.MouseOverBackColor = warnaTombolHover
        btn.BackColor = warnaTombol
        btn.ForeColor = warnaTeksGelap
        btn.Cursor = Cursors.Hand
    End Sub

    Private Sub Susun()
        ' NAMA KONTES
        txtContest.CharacterCasing = CharacterCasing.Upper
        txtContest.Text = st.Contest
        Field("NAMA KONTES (CONTEST)", txtContest, 15, 12, 440)
        ' Kategori Operator
        Combo(cboOperator, {"SINGLE-OP", "MULTI-OP", "CHECKLOG"}, st.KategoriOperator)
        Field("KATEGORI OPERATOR", cboOperator, 15, 60, 140)
        ' Band
        Combo(cboBand, {"ALL", "160M", "80M", "40M", "20M", "15M", "10M", "6M", "2M", "432"}, st.KategoriBand)
        Field("KATEGORI BAND", cboBand, 165, 60, 90)
        ' Mode
        Combo(cboMode, {"SSB", "CW", "DIGI", "FM", "RTTY", "MIXED"}, st.KategoriMode)
        Field("KATEGORI MODE", cboMode, 265, 60, 90)
        ' Power
        Combo(cboPower, {"LOW", "HIGH", "QRP"}, st.KategoriPower)
        Field("POWER", cboPower, 365, 60, 90)

        ' EXCHANGE (selain RST)
        Dim grp As New GroupBox() With {.Text = "Exchange (selain RST)", .Left = 15, .Top = 110, .Width = 440, .Height = 118, .ForeColor = warnaAksen}
        Controls.Add(grp)
        rdoNomorUrut.Text = "Kirim nomor urut (001, 002, ...)" : rdoNomorUrut.Left = 12 : rdoNomorUrut.Top = 22 : rdoNomorUrut.AutoSize = True : rdoNomorUrut.ForeColor = warnaTeksGelap
        grp.Controls.Add(rdoNomorUrut)
        rdoTetap.Text = "Kirim teks tetap:" : rdoTetap.Left = 12 : rdoTetap.Top = 48 : rdoTetap.AutoSize = True : rdoTetap.ForeColor = warnaTeksGelap
        grp.Controls.Add(rdoTetap)
        txtExchKirim.Left = 140 : txtExchKirim.Top = 46 : txtExchKirim.Width = 120
        txtExchKirim.CharacterCasing = CharacterCasing.Upper
        txtExchKirim.Text = st.ExchKirim
        grp.Controls.Add(txtExchKirim)
        grp.Controls.Add(New Label() With {
            .Text = "(kosongkan bila hanya RST)", .Left = 266, .Top = 50, .AutoSize = True, .ForeColor = Color.Gray, .Font = fontLabel})
        ' Both radio buttons share the group box, so they are mutually exclusive. Setting both
        ' explicitly makes exactly one of them checked at the start.
        rdoNomorUrut.Checked = st.ExchKirimNomorUrut
        rdoTetap.Checked = Not st.ExchKirimNomorUrut
        grp.Controls.Add(New Label() With {
            .Text = "Exchange diterima:", .Left = 12, .Top = 84, .AutoSize = True, .ForeColor = warnaTeksGelap})
        ' An empty pilih never matches an item, so Combo picks index 0 first and the next line
        ' then sets the real index.
        Combo(cboExchTerima, {"Tidak ada (hanya RST)", "Ambil dari kolom Provinsi", "Ambil dari kolom Catatan"}, "")
        ' Clamps the stored index into 0–2, so a stored 5 becomes 2 and -1 becomes 0.
        cboExchTerima.SelectedIndex = Math.Max(0, Math.Min(2, st.ExchTerimaDari))
        cboExchTerima.Left = 140 : cboExchTerima.Top = 80 : cboExchTerima.Width = 285
        grp.Controls.Add(cboExchTerima)

        ' Baris kontak
        Field("NAMA OPERATOR (opsional)", txtNama, 15, 240, 210)
        txtNama.Text = st.Nama
        Field("EMAIL (opsional)", txtEmail, 245, 240, 210)
        txtEmail.Text = st.Email
        ' Baris alamat
        Field("ALAMAT (opsional)", txtAlamat, 15, 288, 440)
        txtAlamat.Text = st.Alamat

        ' Tombol
        Dim btnOk As New Button() With {.Text = "Export", .Width = 100, .Height = 30, .Left = 355, .Top = 375}
        GayaTombol(btnOk) : btnOk.BackColor = warnaAksen : btnOk.ForeColor = Color.White
        btnOk.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        AddHandler btnOk.Click, AddressOf btnOk_Click
        Controls.Add(btnOk)

        ' Left is 355 - 8 - 90 = 257, which leaves an 8 px gap before Export. Its DialogResult
        ' closes the dialog as Cancel without any handler.
        Dim btnBatal As New Button() With {.Text = "Batal", .Width = 90, .Height = 30, .Left = btnOk.Left - 8 - 90, .Top = 375, .DialogResult = DialogResult.Cancel}
        GayaTombol(btnBatal)
        Controls.Add(btnBatal)
        ' Enter runs Export and Esc runs Batal.
        AcceptButton = btnOk : CancelButton = btnBatal
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs)
        ' Returning here keeps the dialog open and writes nothing back to the settings.
        If txtContest.Text.Trim() = "" Then
            MessageBox.Show("Nama kontes wajib diisi.", "Export Cabrillo",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtContest.Focus() : Return
        End If
        st.Contest = txtContest.Text.Trim()
        ' Each combo always has a selection because of the fallback in Combo, so these strings are
        ' list items.
        st.KategoriOperator = Convert.ToString(cboOperator.SelectedItem)
        st.KategoriBand = Convert.ToString(cboBand.SelectedItem)
        st.KategoriMode = Convert.ToString(cboMode.SelectedItem)
        st.KategoriPower = Convert.ToString(cboPower.SelectedItem)
        st.ExchKirimNomorUrut = rdoNomorUrut.Checked
        st.ExchKirim = txtExchKirim.Text.Trim()
        ' Stores the index, not the text, matching how ExchTerimaDari is read in Susun.
        st.ExchTerimaDari = cboExchTerima.SelectedIndex
        st.Nama = txtNama.Text.Trim()
        st.Alamat = txtAlamat.Text.Trim()
        st.Email = txtEmail.Text.Trim()
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
