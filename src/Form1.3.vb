Imports System.Net.Http
Imports System.Data.SQLite
Imports System.Web.Script.Serialization
Imports System.Net.NetworkInformation
Imports System.IO.Ports

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Each edit of three or more characters starts a lookup directly. The pending timer is stopped
    ''' here.
    ''' </summary>
    Private Async Sub txtCallsign_TextChanged(sender As Object, e As EventArgs)
        tmrCariCallsign.Stop()
        Dim kw As String = txtCallsign.Text.Trim()
        If kw.Length < 3 Then
            Exit Sub
        End If

        Await LakukanPencarianCallsign(kw)
    End Sub

    Private Async Sub btnCariCallsign_Click(sender As Object, e As EventArgs)
        Dim cs As String = txtCallsign.Text.Trim()
        If String.IsNullOrEmpty(cs) Then
            MessageBox.Show("Masukkan callsign dulu.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        tmrCariCallsign.Stop()
        Await LakukanPencarianCallsign(cs)
    End Sub

    ''' <summary>
    ''' The local callbook is read first, and in offline mode that is all. An online hit overwrites
    ''' the fields; otherwise the local data stays.
    ''' </summary>
    Private Async Function LakukanPencarianCallsign(kodeCallsign As String) As Task

        btnCariCallsign.Enabled = False

        Try

            Dim foundLocally As Boolean = CariDiCallbookLokal(kodeCallsign)

            ' Return inside Try still runs Finally, so the button is re-enabled.
            If Me.chkModeOffline.Checked Then Return

            If foundLocally Then
                SetStatus("Ditemukan di Callbook. Memeriksa update online...")
            Else
                SetStatus("Mencari " & kodeCallsign & "...")
            End If

            Dim serverResult As CallsignResult = Await CallsignLookup.CariCallsignAsync(kodeCallsign)


            If serverResult.Ditemukan Then
                txtNama.Text = serverResult.Nama
                txtProvinsi.Text = serverResult.Provinsi
                SetStatus("Ditemukan : " & serverResult.Nama)


            ElseIf foundLocally Then
                SetStatus("Data dari Callbook lokal (server online tidak tersedia/tidak ada data).")

            Else
                SetStatus(serverResult.PesanError & " (Callbook lokal juga tidak ada datanya)")
            End If

        Catch ex As Exception
            SetStatus("Gagal mencari callsign: " & ex.Message)
        Finally
            btnCariCallsign.Enabled = True
        End Try
    End Function

    ''' <summary>
    ''' Any ping failure or exception shows Offline. After Await the handler resumes on the UI
    ''' thread, so the label is set directly. In offline mode the label keeps its last state.
    ''' </summary>
    Private Async Sub tmrCekKoneksi_Tick(sender As Object, e As EventArgs)
        If Me.chkModeOffline.Checked Then Exit Sub

        Dim statusKoneksi As Boolean = False

        Try
            Using pinger As New Ping()
                Dim reply = Await pinger.SendPingAsync("8.8.8.8", 2500)
                If reply.Status = IPStatus.Success Then
                    statusKoneksi = True
                End If
            End Using
        Catch
            statusKoneksi = False
        End Try


        If statusKoneksi Then
            lblKoneksi.Text = "● Online"
            lblKoneksi.ForeColor = Color.FromArgb(39, 174, 96)
        Else
            lblKoneksi.Text = "● Offline"
            lblKoneksi.ForeColor = Color.FromArgb(192, 57, 43)
        End If
    End Sub
End Class
