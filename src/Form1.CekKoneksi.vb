Imports System.Net.Http
Imports System.Data.SQLite
Imports System.Web.Script.Serialization
Imports System.Net.NetworkInformation
Imports System.IO.Ports

Partial Public Class Form1
    Inherits Form

    Private Async Sub tmrCekKoneksi_Tick(sender As Object, e As EventArgs)
        If Me.chkModeOffline.Checked Then Exit Sub

        Dim statusKoneksi As Boolean = False

        ' Any exception from the ping, such as having no usable network, is treated like a failed
        ' reply, so the label shows Offline.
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
