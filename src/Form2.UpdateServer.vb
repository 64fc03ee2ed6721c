' Handles the button that refreshes the Callbook from the server. After the user confirms, the
' button and cursor show busy state, CallbookCsvIO.UpdateCallbookDariServerAsync is awaited, and
' MuatDaftar reloads the list. MuatDaftar also runs after a failure, and the Finally block
' restores the UI on every path.
Partial Public Class Form2
    Inherits System.Windows.Forms.Form

    Private Async Sub btnUpdateServer_Click(sender As Object, e As EventArgs)
        Dim hasil As DialogResult = MessageBox.Show(
            "Ambil data Callbook terbaru dari server sekarang?" & vbCrLf &
            "Data yang sudah ada akan diperbarui/ditambah (data lama tidak hilang, " &
            "kecuali callsign-nya cocok dan datanya berubah).",
            "Update Data", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        ' Any answer other than Yes leaves the data and UI untouched.
        If hasil <> DialogResult.Yes Then Exit Sub
        ' Disabling the button before the await stops a second click from starting an overlapping
        ' update.
        btnUpdateServer.Enabled = False
        ' The previous cursor is kept so Finally can put back whatever was set before.
        Dim prevCursor As Cursor = Me.Cursor
        Me.Cursor = Cursors.WaitCursor
        lblJumlah.Text = "Sedang mengunduh & memasang data dari server..."
        Try

            Dim jumlah As Integer = Await CallbookCsvIO.UpdateCallbookDariServerAsync()
            MuatDaftar()
            ' The count shown is the value returned by the update call.
            MessageBox.Show(jumlah & " entry berhasil diperbarui dari server.",
                            "Update Berhasil", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Gagal update dari server: " & ex.Message & vbCrLf & vbCrLf &
                            "Pastikan koneksi internet aktif dan server bisa diakses. " &
                            "Kalau masih gagal, bisa pakai tombol 'Import CSV (Excel)' sebagai cadangan.",
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Muat ulang daftar supaya tetap konsisten
            MuatDaftar()
        Finally
            Me.Cursor = prevCursor
            btnUpdateServer.Enabled = True
        End Try
    End Sub
End Class
