''' <summary>
''' Pemilih kegiatan: daftar kegiatan dengan jumlah QSO, buat / ubah / hapus, lalu buka satu.
''' Form1 membaca KegiatanTerpilih* setelah dialog ini kembali dengan OK.
''' </summary>
Partial Public Class Form3

    ''' <summary>
    ''' Stays -1, and the strings below stay empty, unless BukaKegiatan runs. BukaKegiatan is also
    ''' the only place that sets DialogResult to OK, so a cancelled dialog leaves these defaults.
    ''' </summary>
    Public Property KegiatanTerpilihId As Integer = -1
    Public Property KegiatanTerpilihNama As String = ""
    Public Property KegiatanTerpilihCallsignStasiun As String = ""
    Public Property KegiatanTerpilihCallsignOperator As String = ""
    Public Property KegiatanTerpilihGrid As String = ""

    ' Id kegiatan yang sedang diedit di kotak input (-1 = kegiatan baru).
    Private idSedangDiedit As Integer = -1

    ''' <summary>
    ''' The colours and fonts are shared by GayaTombol and TambahField. The fonts are created once
    ''' per form rather than once per control.
    ''' </summary>
    Private ReadOnly warnaAksen As Color = Color.FromArgb(41, 128, 185)
    Private ReadOnly warnaTombol As Color = Color.FromArgb(174, 214, 241)
    Private ReadOnly warnaTombolHover As Color = Color.FromArgb(133, 193, 233)
    Private ReadOnly warnaTeksGelap As Color = Color.FromArgb(21, 67, 96)
    Private ReadOnly fontLabel As New Font("Segoe UI", 8, FontStyle.Regular)
    Private ReadOnly fontInput As New Font("Segoe UI", 9, FontStyle.Regular)

    ''' <summary>
    ''' Every control is placed by pixel coordinates in SusunForm. AutoScaleMode None keeps those
    ''' coordinates from being rescaled.
    ''' </summary>
    Public Sub New()
        Text = "Pilih Kegiatan"
        AutoScaleMode = AutoScaleMode.None
        ClientSize = New Size(720, 520)
        MinimumSize = New Size(600, 420)
        StartPosition = FormStartPosition.CenterScreen
        Font = New Font("Segoe UI", 9)
        BackColor = Color.FromArgb(235, 244, 253)
        SusunForm()
        ' The list is filled on Load, after the controls exist, rather than in the constructor.
        AddHandler Load, Sub() MuatDaftar()
    End Sub

    ''' <summary>
    ''' This applies the light button style. Callers that want the accent look override BackColor
    ''' and ForeColor after this call, so the call must come first or it would overwrite them.
    ''' </summary>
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
    ''' The caption sits at top, and the control sits 18 px lower with the same left and width. For
    ''' example, NAMA KEGIATAN at top 25 puts its box at 43, 24 px tall, ending at 67, just above
    ''' the second row at 70.
    ''' </summary>
    Private Sub TambahField(parent As Control, label As String, ctrl As Control, left As Integer, top As Integer, width As Integer)
        Dim lbl As New Label()
        lbl.Text = label : lbl.Left = left : lbl.Top = top : lbl.Width = width
        lbl.ForeColor = Color.Gray : lbl.Font = fontLabel : lbl.AutoSize = False : lbl.Height = 15
        parent.Controls.Add(lbl)
        ctrl.Font = fontInput : ctrl.Left = left : ctrl.Top = top + 18 : ctrl.Width = width : ctrl.Height = 24
        parent.Controls.Add(ctrl)
    End Sub

    Private Sub SusunForm()
        Dim grpInput As New GroupBox()
        grpInput.Text = "Buat / Edit Kegiatan"
        grpInput.Left = 15 : grpInput.Top = 10 : grpInput.Width = 690 : grpInput.Height = 120
        grpInput.ForeColor = warnaAksen
        grpInput.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        grpInput.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpInput)

        TambahField(grpInput, "NAMA KEGIATAN", txtNama, 15, 25, 420)
        ' The second row is three columns at left 15, 165 and 315, with a 10 px gap between each
        ' 140 px field.
        TambahField(grpInput, "CALLSIGN STASIUN", txtCallsignStasiun, 15, 70, 140)
        TambahField(grpInput, "CALLSIGN OPERATOR", txtCallsignOperator, 165, 70, 140)
        TambahField(grpInput, "GRID LOCATOR", txtGrid, 315, 70, 120)
        ' Callsigns and grid are forced to upper case as typed. The activity name keeps its
        ' casing.
        For Each t In {txtCallsignStasiun, txtCallsignOperator, txtGrid}
            t.CharacterCasing = CharacterCasing.Upper
        Next

        ' The three buttons stack at left 560 inside the 690 px group, at tops 20, 52 and 84, 32
        ' px apart.
        btnSimpan.Text = "💾 Simpan" : btnSimpan.Left = 560 : btnSimpan.Top = 20 : btnSimpan.Width = 115 : btnSimpan.Height = 26
        GayaTombol(btnSimpan) : btnSimpan.BackColor = warnaAksen : btnSimpan.ForeColor = Color.White
        grpInput.Controls.Add(btnSimpan)
        AddHandler btnSimpan.Click, AddressOf btnSimpan_Click

        btnHapus.Text = "Hapus" : btnHapus.Left = 560 : btnHapus.Top = 52 : btnHapus.Width = 115 : btnHapus.Height = 26
        GayaTombol(btnHapus) : grpInput.Controls.Add(btnHapus)
        AddHandler btnHapus.Click, AddressOf btnHapus_Click

        btnBersihkan.Text = "Bersihkan" : btnBersihkan.Left = 560 : btnBersihkan.Top = 84 : btnBersihkan.Width = 115 : btnBersihkan.Height = 26
        GayaTombol(btnBersihkan) : grpInput.Controls.Add(btnBersihkan)
        ' This clears the boxes and returns the editor to new-activity mode without touching the
        ' database.
        AddHandler btnBersihkan.Click, Sub() BersihkanInput()

        ' The grid starts at 140, 10 px below the group box, which ends at 10 + 120 = 130.
        dgvKegiatan.Left = 15 : dgvKegiatan.Top = 140 : dgvKegiatan.Width = 690 : dgvKegiatan.Height = 320
        dgvKegiatan.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' Read-only, single, full-row selection means SelectedRows(0) is the one row Hapus and
        ' Buka act on.
        dgvKegiatan.ReadOnly = True : dgvKegiatan.AllowUserToAddRows = False
        dgvKegiatan.AllowUserToDeleteRows = False : dgvKegiatan.MultiSelect = False
        dgvKegiatan.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvKegiatan.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvKegiatan.RowHeadersVisible = False : dgvKegiatan.BackgroundColor = Color.White
        dgvKegiatan.BorderStyle = BorderStyle.None : dgvKegiatan.GridColor = Color.FromArgb(214, 234, 248)
        dgvKegiatan.ColumnHeadersDefaultCellStyle.BackColor = warnaAksen
        dgvKegiatan.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgvKegiatan.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        dgvKegiatan.ColumnHeadersHeight = 30 : dgvKegiatan.EnableHeadersVisualStyles = False
        dgvKegiatan.DefaultCellStyle.SelectionBackColor = warnaTombolHover
        dgvKegiatan.DefaultCellStyle.SelectionForeColor = warnaTeksGelap
        dgvKegiatan.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 250, 254)
        AddHandler dgvKegiatan.CellClick, AddressOf dgvKegiatan_CellClick
        ' A header double-click reports RowIndex -1, so only data rows open an activity.
        AddHandler dgvKegiatan.CellDoubleClick, Sub(s, ev) If ev.RowIndex >= 0 Then BukaKegiatan()
        Controls.Add(dgvKegiatan)

        btnBuka.Text = "📖 Buka Kegiatan" : btnBuka.Left = 565 : btnBuka.Top = 475 : btnBuka.Width = 140 : btnBuka.Height = 30
        btnBuka.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        GayaTombol(btnBuka) : btnBuka.BackColor = warnaAksen : btnBuka.ForeColor = Color.White
        btnBuka.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        Controls.Add(btnBuka)
        AddHandler btnBuka.Click, Sub() BukaKegiatan()

        ' This sits 8 px left of btnBuka: 565 - 8 - 90 = 467. Its Cancel DialogResult closes the
        ' dialog when it is shown modally. CancelButton lets Esc do the same, leaving
        ' KegiatanTerpilihId at -1.
        btnBatal.Text = "Batal" : btnBatal.Left = btnBuka.Left - 8 - 90 : btnBatal.Top = 475 : btnBatal.Width = 90 : btnBatal.Height = 30
        btnBatal.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnBatal.DialogResult = DialogResult.Cancel
        GayaTombol(btnBatal) : Controls.Add(btnBatal)
        CancelButton = btnBatal
    End Sub

    ''' <summary>
    ''' The data source is replaced on every call, so rows always reflect the database after a save
    ''' or delete. The Id column is hidden but still read by CellClick, Hapus and Buka through
    ''' row.Cells("Id").
    ''' </summary>
    Private Sub MuatDaftar()
        dgvKegiatan.DataSource = Database.GetKegiatanList()
        If dgvKegiatan.Columns.Contains("Id") Then dgvKegiatan.Columns("Id").Visible = False
        ' Each entry is "column|header". For example, "JumlahQso|QSO" is split at "|" into column
        ' JumlahQso, which is titled QSO. A column that does not exist is skipped.
        For Each k In {"NamaKegiatan|Kegiatan", "CallsignStasiun|Stasiun", "CallsignOperator|Operator",
                       "GridLocator|Grid", "TanggalDibuat|Dibuat", "JumlahQso|QSO"}
            Dim p = k.Split("|"c)
            If dgvKegiatan.Columns.Contains(p(0)) Then dgvKegiatan.Columns(p(0)).HeaderText = p(1)
        Next
    End Sub

    ''' <summary>
    ''' Convert.ToString turns Nothing or DBNull into an empty string, so empty cells fill the boxes
    ''' with "".
    ''' </summary>
    Private Function Sel(row As DataGridViewRow, kolom As String) As String
        Return Convert.ToString(row.Cells(kolom).Value)
    End Function

    ''' <summary>
    ''' Clicking a row loads it into the boxes and stores its Id. The next Simpan then updates that
    ''' activity instead of inserting. Header clicks (RowIndex -1) are ignored.
    ''' </summary>
    Private Sub dgvKegiatan_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Return
        Dim row = dgvKegiatan.Rows(e.RowIndex)
        idSedangDiedit = Convert.ToInt32(row.Cells("Id").Value)
        txtNama.Text = Sel(row, "NamaKegiatan")
        txtCallsignStasiun.Text = Sel(row, "CallsignStasiun")
        txtCallsignOperator.Text = Sel(row, "CallsignOperator")
        txtGrid.Text = Sel(row, "GridLocator")
    End Sub

    ''' <summary>
    ''' This is called after both saving and deleting, so a later Simpan cannot update an activity
    ''' that was just saved or deleted.
    ''' </summary>
    Private Sub BersihkanInput()
        idSedangDiedit = -1
        txtNama.Clear() : txtCallsignStasiun.Clear() : txtCallsignOperator.Clear() : txtGrid.Clear()
        txtNama.Focus()
    End Sub

    ' Kegiatan baru bila tidak ada yang diedit, selain itu ubah kegiatan yang diklik.
    Private Sub btnSimpan_Click(sender As Object, e As EventArgs)
        ' Only the name is required. Station, operator and grid may be saved blank.
        If String.IsNullOrWhiteSpace(txtNama.Text) Then
            MessageBox.Show("Nama kegiatan wajib diisi.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtNama.Focus()
            Return
        End If
        Try
            ' -1 means no row was clicked since the last clear, so a new activity is inserted.
            If idSedangDiedit = -1 Then
                Database.InsertKegiatan(txtNama.Text, txtCallsignStasiun.Text, txtCallsignOperator.Text, txtGrid.Text)
            Else
                Database.UpdateKegiatan(idSedangDiedit, txtNama.Text, txtCallsignStasiun.Text, txtCallsignOperator.Text, txtGrid.Text)
            End If
            ' Reload and clear run only when the database call succeeds. On an exception the typed
            ' values stay in the boxes for another attempt.
            MuatDaftar()
            BersihkanInput()
        Catch ex As Exception
            MessageBox.Show("Gagal menyimpan kegiatan: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnHapus_Click(sender As Object, e As EventArgs)
        ' With no selected row the button does nothing, silently.
        If dgvKegiatan.SelectedRows.Count = 0 Then Return
        Dim row = dgvKegiatan.SelectedRows(0)
        ' The prompt names the activity and its QSO count from the grid, for example "Hapus
        ' kegiatan "Field Day" beserta 12 QSO-nya?".
        Dim konfirm = MessageBox.Show("Hapus kegiatan """ & Sel(row, "NamaKegiatan") & """ beserta " &
                                      Sel(row, "JumlahQso") & " QSO-nya? Tindakan ini tidak bisa dibatalkan.",
                                      "Konfirmasi", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        If konfirm = DialogResult.Yes Then
            Database.DeleteKegiatan(Convert.ToInt32(row.Cells("Id").Value))
            MuatDaftar()
            BersihkanInput()
        End If
    End Sub

    ''' <summary>
    ''' The values come from the selected grid row, not from the text boxes. Unsaved edits in the
    ''' boxes are therefore not what the caller receives.
    ''' </summary>
    Private Sub BukaKegiatan()
        If dgvKegiatan.SelectedRows.Count = 0 Then
            MessageBox.Show("Pilih dulu kegiatan dari daftar, atau buat kegiatan baru.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim row = dgvKegiatan.SelectedRows(0)
        KegiatanTerpilihId = Convert.ToInt32(row.Cells("Id").Value)
        KegiatanTerpilihNama = Sel(row, "NamaKegiatan")
        KegiatanTerpilihCallsignStasiun = Sel(row, "CallsignStasiun")
        KegiatanTerpilihCallsignOperator = Sel(row, "CallsignOperator")
        KegiatanTerpilihGrid = Sel(row, "GridLocator")
        ' The caller checks for OK before reading the KegiatanTerpilih properties.
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
