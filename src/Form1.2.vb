Imports System.Net.NetworkInformation

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>Pencarian callsign otomatis setelah pengguna berhenti mengetik.</summary>
    Private Async Sub CariCallsignOtomatis(sender As Object, e As EventArgs)
        ' Stopping the timer makes a single pause in typing trigger only one lookup.
        tmrCariCallsign.Stop()
        Dim callsignSementara As String = txtCallsign.Text.Trim()
        ' Callsign terlalu pendek, belum dicari.
        If callsignSementara.Length < 3 Then Exit Sub

        Await LakukanPencarianCallsign(callsignSementara)
    End Sub

    ' Pencarian callsign secara manual lewat tombol.
    Private Async Sub btnCariCallsign_Click(sender As Object, e As EventArgs)
        Dim callsign As String = txtCallsign.Text.Trim()
        If String.IsNullOrEmpty(callsign) Then
            MessageBox.Show("Masukkan callsign dulu.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Exit Sub
        End If
        ' Cancels a pending automatic lookup so the same callsign is not searched twice.
        tmrCariCallsign.Stop()
        Await LakukanPencarianCallsign(callsign)
    End Sub

    ' Cari callsign di callbook lokal dulu, lalu (bila tidak offline) di server online.
    Private Async Function LakukanPencarianCallsign(callsign As String) As Task
        ' Re-enabled in Finally, which also runs on the offline early Return and on errors.
        btnCariCallsign.Enabled = False
        Try
            Dim adaDiLokal As Boolean = CariDiCallbookLokal(callsign)
            ' In offline mode only the local callbook result is shown.
            If chkModeOffline.Checked Then Return

            If adaDiLokal Then
                SetStatus("Ditemukan di Callbook. Memeriksa update online...")
            Else
                SetStatus("Mencari " & callsign & "...")
            End If

            Dim hasil As CallsignResult = Await CallsignLookup.CariCallsignAsync(callsign)
            If hasil.Ditemukan Then
                txtNama.Text = hasil.Nama
                txtProvinsi.Text = hasil.Provinsi
                SetStatus("Ditemukan : " & hasil.Nama)
            ElseIf adaDiLokal Then
                SetStatus("Data dari Callbook lokal (server online tidak tersedia/tidak ada data).")
            Else
                SetStatus(hasil.PesanError & " (Callbook lokal juga tidak ada datanya)")
            End If
        Catch ex As Exception
            SetStatus("Gagal mencari callsign: " & ex.Message)
        Finally
            btnCariCallsign.Enabled = True
        End Try
    End Function

    ' Tampilkan status koneksi internet (ping) di label koneksi.
    Private Async Function PeriksaKoneksiInternet() As Task
        ' In offline mode the connection label is left unchanged.
        If chkModeOffline.Checked Then Return
        Try
            Using ping As New Ping()
                ' Waits up to 2500 ms; any non-success status or an exception shows Offline.
                Dim balasan As PingReply = Await ping.SendPingAsync("8.8.8.8", 2500)
                If balasan.Status = IPStatus.Success Then
                    lblKoneksi.Text = "● Online"
                    lblKoneksi.ForeColor = Color.FromArgb(39, 174, 96)
                Else
                    lblKoneksi.Text = "● Offline"
                    lblKoneksi.ForeColor = Color.FromArgb(192, 57, 43)
                End If
            End Using
        Catch
            lblKoneksi.Text = "● Offline"
            lblKoneksi.ForeColor = Color.FromArgb(192, 57, 43)
        End Try
    End Function

End Class
