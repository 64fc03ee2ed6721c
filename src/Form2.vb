' Builds a callbook editor window entirely in code and keeps its grid in step with the `Database`
' module. The constructor lays out the controls and defers the first load to the Load event. Every
' action that changes data calls `Database` first and then `MuatDaftar`, which refills the grid
' and the total label. Clicking a grid row copies that row into the four text fields. Save and
' delete then act on whatever callsign those fields hold, so the fields are the shared state
' between the grid and the buttons.
Imports System.IO

Partial Public Class Form2

    Private ReadOnly warnaAksen As Color = Color.FromArgb(41, 128, 185)
    Private ReadOnly warnaTombol As Color = Color.FromArgb(174, 214, 241)
    Private ReadOnly warnaTombolHover As Color = Color.FromArgb(133, 193, 233)

    Private ReadOnly fontLabel As New Font("Segoe UI", 8, FontStyle.Regular)
    Private ReadOnly fontInput As New Font("Segoe UI", 9, FontStyle.Regular)

    Public Sub New()
        Text = "Callbook - Database Callsign Lokal"
        ' Scaling is turned off because every control below is placed with fixed pixel coordinates
        ' sized for the 820x620 client area.
        AutoScaleMode = Windows.Forms.AutoScaleMode.None
        ClientSize = New Size(820, 620)
        StartPosition = FormStartPosition.CenterParent
        Font = New Font("Segoe UI", 9)
        BackColor = Color.FromArgb(235, 244, 253)
        MinimumSize = New Size(650, 450)
        Dim icoPath As String = Path.Combine(Application.StartupPath, "ina.ico")
        ' The icon is optional: when ina.ico is absent beside the executable, the form keeps its
        ' default icon.
        If File.Exists(icoPath) Then Icon = New Icon(icoPath)
        SusunForm()
        ' The handler is attached after `SusunForm`, so the grid and search box exist before the
        ' first `MuatDaftar` runs when the form is shown.
        AddHandler Load, AddressOf Form2_Load
    End Sub

    Private Sub Form2_Load(sender As Object, e As EventArgs)
        MuatDaftar()
    End Sub

    ''' <summary>
    ''' Applies the shared flat look; callers that want an accent colour must set `BackColor` after
    ''' this call, or it would be overwritten with `warnaTombol`.
    ''' </summary>
    Private Sub GayaTombol(btn As Button)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderColor = warnaAksen
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.MouseOverBackColor = warnaTombolHover
        btn.BackColor = warnaTombol
        btn.ForeColor = Color.FromArgb(21, 67, 96)
        btn.Cursor = Cursors.Hand
    End Sub

    Private Sub SusunForm()
        Dim grpInput As New GroupBox()
        grpInput.Text = "Tambah / Edit Entry Callbook"
        grpInput.Left = 15 : grpInput.Top = 10 : grpInput.Width = 775 : grpInput.Height = 130
        grpInput.ForeColor = warnaAksen
        grpInput.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        ' Left and right anchors let the group widen with the form, while the buttons inside keep
        ' their fixed left positions.
        grpInput.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpInput)

        ' Each field gets a label at the given top and its input 18 px lower, e.g. CALLSIGN at
        ' (15,25) with its box at (15,43), 150 wide.
        TambahField(grpInput, "CALLSIGN", txtCallsign, 15, 25, 150)
        TambahField(grpInput, "NAMA", txtNama, 180, 25, 250)
        TambahField(grpInput, "PROVINSI", txtProvinsi, 445, 25, 200)
        ' The notes box lands at top 90 with height 24, ending at 114, which fits inside the
        ' 130-high group.
        TambahField(grpInput, "CATATAN", txtCatatan, 15, 72, 630)

        btnSimpan.Text = "💾 Simpan" : btnSimpan.Left = 655 : btnSimpan.Top = 20 : btnSimpan.Width = 105 : btnSimpan.Height = 26
        GayaTombol(btnSimpan) : btnSimpan.BackColor = warnaAksen : btnSimpan.ForeColor = Color.White
        grpInput.Controls.Add(btnSimpan)
        AddHandler btnSimpan.Click, AddressOf btnSimpan_Click

        btnHapus.Text = "Hapus" : btnHapus.Left = 655 : btnHapus.Top = 52 : btnHapus.Width = 105 : btnHapus.Height = 26
        GayaTombol(btnHapus) : grpInput.Controls.Add(btnHapus)
        AddHandler btnHapus.Click, AddressOf btnHapus_Click

        btnBersihkan.Text = "Bersihkan" : btnBersihkan.Left = 655 : btnBersihkan.Top = 84 : btnBersihkan.Width = 105 : btnBersihkan.Height = 26
        GayaTombol(btnBersihkan) : grpInput.Controls.Add(btnBersihkan)
        AddHandler btnBersihkan.Click, Sub() BersihkanInput()

        Dim lblCari As New Label() With {.Text = "Cari...", .Left = 15, .Top = 150, .Width = 45, .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        Controls.Add(lblCari)

        txtCari.Left = 65 : txtCari.Top = 147 : txtCari.Width = 220
        txtCari.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Controls.Add(txtCari)
        ' Every keystroke in the search box reloads the list, so the grid filters live as the user
        ' types.
        AddHandler txtCari.TextChanged, Sub() MuatDaftar()

        btnImportCsv.Text = "↑ Import CSV (Excel)"
        btnImportCsv.Left = 375 : btnImportCsv.Top = 145 : btnImportCsv.Width = 170 : btnImportCsv.Height = 26
        btnImportCsv.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        GayaTombol(btnImportCsv) : Controls.Add(btnImportCsv)
        AddHandler btnImportCsv.Click, AddressOf btnImportCsv_Click

        btnUpdateServer.Text = "🔄 Update Data dari Server"
        btnUpdateServer.Left = 560 : btnUpdateServer.Top = 145 : btnUpdateServer.Width = 200 : btnUpdateServer.Height = 26
        btnUpdateServer.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        GayaTombol(btnUpdateServer) : btnUpdateServer.BackColor = warnaAksen : btnUpdateServer.ForeColor = Color.White
        Controls.Add(btnUpdateServer)
        AddHandler btnUpdateServer.Click, AddressOf btnUpdateServer_Click

        dgvCallbook.Left = 15 : dgvCallbook.Top = 180 : dgvCallbook.Width = 775 : dgvCallbook.Height = 360
        dgvCallbook.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' The grid is display-only; all edits go through the text fields and the Save button.
        dgvCallbook.ReadOnly = True : dgvCallbook.AllowUserToAddRows = False
        dgvCallbook.AllowUserToDeleteRows = False
        dgvCallbook.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvCallbook.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvCallbook.RowHeadersVisible = False : dgvCallbook.BackgroundColor = Color.White
        dgvCallbook.BorderStyle = BorderStyle.None : dgvCallbook.GridColor = Color.FromArgb(214, 234, 248)
        dgvCallbook.ColumnHeadersDefaultCellStyle.BackColor = warnaAksen
        dgvCallbook.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgvCallbook.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        dgvCallbook.ColumnHeadersHeight = 30 : dgvCallbook.EnableHeadersVisualStyles = False
        dgvCallbook.DefaultCellStyle.SelectionBackColor = warnaTombolHover
        dgvCallbook.DefaultCellStyle.SelectionForeColor = Color.FromArgb(21, 67, 96)
        dgvCallbook.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 250, 254)
        AddHandler dgvCallbook.CellClick, AddressOf dgvCallbook_CellClick
        Controls.Add(dgvCallbook)

        lblJumlah.Left = 15 : lblJumlah.Top = 550 : lblJumlah.Width = 400
        lblJumlah.ForeColor = Color.Gray : lblJumlah.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(lblJumlah)

        btnHapusSemua.Text = "Hapus Semua Callbook" : btnHapusSemua.Left = 570 : btnHapusSemua.Top = 545
        btnHapusSemua.Width = 190 : btnHapusSemua.Height = 27
        btnHapusSemua.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        GayaTombol(btnHapusSemua) : btnHapusSemua.BackColor = Color.FromArgb(245, 183, 177)
        Controls.Add(btnHapusSemua)
        AddHandler btnHapusSemua.Click, AddressOf btnHapusSemua_Click
    End Sub

    ''' <summary>
    ''' With `AutoSize` off and a fixed height of 15, the label cannot grow into the input placed 18
    ''' px below it.
    ''' </summary>
    Private Sub TambahField(parent As Control, label As String, ctrl As Control, left As Integer, top As Integer, width As Integer)
        Dim lbl As New Label()
        lbl.Text = label : lbl.Left = left : lbl.Top = top : lbl.Width = width
        lbl.ForeColor = Color.Gray : lbl.Font = fontLabel : lbl.AutoSize = False : lbl.Height = 15
        parent.Controls.Add(lbl)
        ctrl.Font = fontInput : ctrl.Left = left : ctrl.Top = top + 18 : ctrl.Width = width : ctrl.Height = 24
        parent.Controls.Add(ctrl)
    End Sub

    Private Sub btnSimpan_Click(sender As Object, e As EventArgs)
        ' Only the callsign is required; name, province and notes may be left blank.
        If String.IsNullOrWhiteSpace(txtCallsign.Text) Then
            MessageBox.Show("Callsign wajib diisi.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCallsign.Focus()
            Return
        End If

        Try
            ' All four values are trimmed before saving, so stray spaces pasted from the grid or
            ' typed by hand are not stored.
            Database.SimpanCallbook(txtCallsign.Text.Trim(), txtNama.Text.Trim(),
                                    txtProvinsi.Text.Trim(), txtCatatan.Text.Trim())
            ' The list is refreshed before the fields are cleared; if the save throws, neither
            ' step runs and the typed values stay for another try.
            MuatDaftar()
            BersihkanInput()
        Catch ex As Exception
            MessageBox.Show("Gagal menyimpan: " & ex.Message, "Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnHapus_Click(sender As Object, e As EventArgs)
        ' An empty callsign returns without any message, since there is nothing to delete.
        If String.IsNullOrWhiteSpace(txtCallsign.Text) Then Return

        Dim konfirm = MessageBox.Show(
            "Hapus callsign " & txtCallsign.Text.Trim().ToUpper() & " dari Callbook?",
            "Konfirmasi", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If konfirm = DialogResult.Yes Then
            Database.HapusCallbook(txtCallsign.Text.Trim())
            MuatDaftar()
            BersihkanInput()
        End If
    End Sub

    Private Sub BersihkanInput()
        txtCallsign.Clear()
        txtNama.Clear()
        txtProvinsi.Clear()
        txtCatatan.Clear()
        txtCallsign.Focus()
    End Sub

    Private Sub dgvCallbook_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        ' A row index of -1 means the column header was clicked, so it is ignored.
        If e.RowIndex < 0 Then Return
        Dim row As DataGridViewRow = dgvCallbook.Rows(e.RowIndex)
        ' Cells are read by column name, so the table from `AmbilSemuaCallbook` must have columns
        ' Callsign, Nama, Provinsi and Catatan. `Convert.ToString` turns `DBNull` or `Nothing`
        ' into an empty string.
        txtCallsign.Text = Convert.ToString(row.Cells("Callsign").Value)
        txtNama.Text = Convert.ToString(row.Cells("Nama").Value)
        txtProvinsi.Text = Convert.ToString(row.Cells("Provinsi").Value)
        txtCatatan.Text = Convert.ToString(row.Cells("Catatan").Value)
    End Sub

    Private Sub btnImportCsv_Click(sender As Object, e As EventArgs)
        Using ofd As New OpenFileDialog()
            ofd.Filter = "CSV / Excel CSV (*.csv)|*.csv|Semua File (*.*)|*.*"
            If ofd.ShowDialog() = DialogResult.OK Then
                ' The button is disabled and the wait cursor shown for the import; the `Finally`
                ' block restores both on success or failure.
                btnImportCsv.Enabled = False
                Dim cursorLama = Cursor : Cursor = Cursors.WaitCursor
                Try
                    ' The returned count is shown to the user as the number of imported entries.
                    Dim jumlah = CallbookCsvIO.ImporCallbookCsv(ofd.FileName)
                    MuatDaftar()

                    MessageBox.Show(jumlah & " entry berhasil diimpor ke Callbook.",
                                    "Import Berhasil", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Gagal import: " & ex.Message, "Error",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                Finally
                    Cursor = cursorLama : btnImportCsv.Enabled = True
                End Try
            End If
        End Using
    End Sub

    Private Sub btnHapusSemua_Click(sender As Object, e As EventArgs)
        ' Uses a warning icon and an explicit Yes/No, because this removes every entry at once.
        Dim konfirm = MessageBox.Show(
            "Yakin mau hapus SEMUA data Callbook? Tindakan ini tidak bisa dibatalkan.",
            "Konfirmasi", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

        If konfirm = DialogResult.Yes Then
            Database.HapusSemuaCallbook()
            MuatDaftar()
        End If
    End Sub

    Private Sub MuatDaftar()
        ' The search text is trimmed before it is passed as the filter, so leading or trailing
        ' spaces do not change the result.
        Dim dt = Database.AmbilSemuaCallbook(txtCari.Text.Trim())
        dgvCallbook.DataSource = dt
        ' The total comes from a separate call that is given no search text, so it can differ from
        ' the number of rows shown while a filter is active.
        lblJumlah.Text = "Total entry Callbook: " & Database.HitungCallbook()
    End Sub

End Class
