' Serves requests one at a time on a single background thread started by Mulai, which must run
' after the constructor has added the prefix. Each request is recorded in Permintaan under a lock
' before it is routed by path. The CSV files in data/ are read again on every request, so edits to
' them apply without a restart. Any exception from a handler is returned as a 500 response
' carrying the exception message.
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Stand-in (not the real services) for the three servers the logbook calls, on one local
''' HttpListener, answering from the files in data/:
''' GET  /aa/proxy.php?callsign=X   callsign lookup (callsign.csv)
''' GET  /db/callbook.csv           callbook download (callbook.csv)
''' POST /api_receive_qso.php       QSL card service (qslku.csv: members and their API keys)
''' </summary>
Public Class ServerStandIn
    Public ReadOnly Alamat As String
    Private ReadOnly folderData As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
    Private ReadOnly listener As New HttpListener()
    Private ReadOnly json As New JavaScriptSerializer()

    ' Permintaan yang sudah dilayani ("GET /aa/proxy.php?callsign=X") dan QSO yang dicatat.
    Public ReadOnly Permintaan As New List(Of String)
    Public ReadOnly QsoDicatat As New List(Of String)

    Public Sub New(alamat As String)
        Me.Alamat = alamat
        listener.Prefixes.Add(alamat)
    End Sub

    Public Sub Mulai()
        listener.Start()
        Dim t As New Threading.Thread(AddressOf Layani) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Layani()
        Do While listener.IsListening
            Dim ctx = listener.GetContext()
            SyncLock Permintaan
                Permintaan.Add(ctx.Request.HttpMethod & " " & ctx.Request.Url.PathAndQuery)
            End SyncLock
            Try
                Select Case ctx.Request.Url.AbsolutePath
                    Case "/aa/proxy.php" : CariCallsign(ctx)
                    Case "/db/callbook.csv" : Jawab(ctx, 200, File.ReadAllText(Path.Combine(folderData, "callbook.csv")), "text/csv")
                    Case "/api_receive_qso.php" : TerimaQso(ctx)
                    Case Else : Jawab(ctx, 404, "Not found", "text/plain")
                End Select
            Catch ex As Exception
                Jawab(ctx, 500, ex.Message, "text/plain")
            End Try
        Loop
    End Sub

    Private Sub Jawab(ctx As HttpListenerContext, kode As Integer, isi As String, jenis As String)
        Dim b = Encoding.UTF8.GetBytes(isi)
        ctx.Response.StatusCode = kode
        ctx.Response.ContentType = jenis & "; charset=utf-8"
        ctx.Response.OutputStream.Write(b, 0, b.Length)
        ctx.Response.Close()
    End Sub

    Private Sub JawabJson(ctx As HttpListenerContext, kode As Integer, isi As Object)
        Jawab(ctx, kode, json.Serialize(isi), "application/json")
    End Sub

    ' Baris data berkolom dengan header di baris pertama; kunci kolom pertama dalam huruf besar.
    Private Function Tabel(nama As String) As Dictionary(Of String, Dictionary(Of String, String))
        Dim baris = File.ReadAllLines(Path.Combine(folderData, nama)).Where(Function(b) b.Trim() <> "").ToList()
        Dim kolom = baris(0).Split(","c)
        Dim hasil As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        For Each b In baris.Skip(1)
            Dim isi = b.Split(","c)
            hasil(isi(0).Trim()) = kolom.Select(Function(k, i) New With {k, .v = If(i < isi.Length, isi(i).Trim(), "")}).ToDictionary(Function(x) x.k, Function(x) x.v)
        Next
        Return hasil
    End Function

    Private Sub CariCallsign(ctx As HttpListenerContext)
        Dim cs = If(ctx.Request.QueryString("callsign"), "").Trim()
        Dim daftar = Tabel("callsign.csv")
        If Not daftar.ContainsKey(cs) Then
            JawabJson(ctx, 404, New Dictionary(Of String, Object) From {{"success", False}})
        ElseIf daftar(cs)("active") <> "1" Then
            JawabJson(ctx, 200, New Dictionary(Of String, Object) From {{"success", False}, {"extra", "inactive"}})
        Else
            Dim r = daftar(cs)
            JawabJson(ctx, 200, New Dictionary(Of String, Object) From {{"success", True}, {"call", r("call")}, {"name", r("name")},
                      {"qth", r("qth")}, {"category", r("category")}, {"type", r("type")}, {"valid_thru", r("valid_thru")}})
        End If
    End Sub

    Private Sub TerimaQso(ctx As HttpListenerContext)
        Dim teks As String
        Using sr As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
            teks = sr.ReadToEnd()
        End Using
        Dim q = json.Deserialize(Of Dictionary(Of String, String))(teks)
        Dim anggota = Tabel("qslku.csv")
        Dim pengirim = anggota.Values.FirstOrDefault(Function(a) a("api_key") = q("api_key"))
        Dim lawan = q("opponent_callsign")
        If pengirim Is Nothing Then
            JawabJson(ctx, 401, New Dictionary(Of String, Object) From {{"success", False}, {"message", "API key tidak dikenal."}})
        ElseIf Not anggota.ContainsKey(lawan) Then
            JawabJson(ctx, 400, New Dictionary(Of String, Object) From {{"success", False}, {"message", "Callsign " & lawan & " belum terdaftar di QSLku."}})
        Else
            Dim catatan = String.Join(",", pengirim("callsign"), lawan, q("qso_date"), q("qso_time"), q("band"), q("mode"), q("rst_sent"), q("rst_rcvd"))
            SyncLock QsoDicatat
                QsoDicatat.Add(catatan)
            End SyncLock
            Console.WriteLine("QSO dicatat: " & catatan)
            JawabJson(ctx, 200, New Dictionary(Of String, Object) From {{"success", True}, {"message", "QSO dengan " & lawan & " dicatat (Pending)."}})
        End If
    End Sub
End Class
