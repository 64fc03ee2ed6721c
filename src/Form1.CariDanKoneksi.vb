' Runs a callsign search once the typing timer fires, and shows internet status from a ping in the
' connection label. The search handler stops its timer first, so each tick starts at most one
' search.
Imports System.Net.NetworkInformation

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>Pencarian callsign otomatis setelah pengguna berhenti mengetik.</summary>
    Private Async Sub CariCallsignOtomatis(sender As Object, e As EventArgs)
        ' The timer is stopped before the await, so it cannot fire again and start a second search
        ' while this one is still running.
        tmrCariCallsign.Stop()
        Dim callsignSementara As String = txtCallsign.Text.Trim()
        ' Callsign terlalu pendek, belum dicari.
        If callsignSementara.Length < 3 Then Exit Sub

        Await LakukanPencarianCallsign(callsignSementara)
    End Sub

    ' Tampilkan status koneksi internet (ping) di label koneksi.
    Private Async Function PeriksaKoneksiInternet() As Task
        ' In offline mode no ping is sent and the label keeps whatever it showed before.
        If chkModeOffline.Checked Then Return
        Try
            Using ping As New Ping()
                ' Waits up to 2500 ms. A timeout returns a non-success status, and an exception is
                ' caught below, so both paths show Offline.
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
