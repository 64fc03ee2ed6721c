' Sends single QSO records as JSON POST requests to an online QSL card service and keeps, between
' runs, the API address, the key and a log of which QSOs were already sent. Muat loads both files
' once into module-level state. SudahTerkirim reads that log, TandaiTerkirim adds to it and
' appends to disk, and SimpanPengaturan writes the settings back. KirimSatu builds the JSON with
' the small Json escaper, posts it, and turns the reply into a status word and message on the
' QsoKirim it was given. File errors are swallowed, so a missing or unreadable file leaves the
' defaults in place.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Pengiriman kartu QSL elektronik ke server QSLku (layanan online).
''' Memakai API key dan permintaan POST JSON berisi callsign / tanggal / waktu / band / mode.
''' </summary>
Public Module QslkuApi
    Public Const SITUS As String = "https://kartu-online.example"
    Public Const API_BAWAAN As String = "https://kartu-online.example/api_receive_qso.php"
    Public Const HALAMAN_DESAIN As String = "https://kartu-online.example/qsl_designer.php"
    Public Const HALAMAN_API As String = "https://kartu-online.example/api_settings.php"
    Public Const HALAMAN_LOGBOOK As String = "https://kartu-online.example/logbook.php"
    Public Const HALAMAN_DOWNLOAD As String = "https://kartu-online.example/qsl_download.php"

    ''' <summary>
    ''' Default address until Muat reads a non-empty Api line or the form stores typed text.
    ''' </summary>
    Public AlamatApi As String = API_BAWAAN
    Public ApiKey As String = ""

    ' Catatan QSO yang sudah dikirim (kunci dari QsoKirim.Kunci).
    Private ReadOnly terkirim As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Set before reading, so a load that throws partway is never retried; whatever was read before
    ''' the error is kept.
    ''' </summary>
    Private sudahDimuat As Boolean = False

    ''' <summary>
    ''' Returns the per-user SYRENIXLogger folder under AppData. CreateDirectory does nothing when the
    ''' folder already exists, so every caller can write into it directly.
    ''' </summary>
    Private Function Folder() As String
        Dim f = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SYRENIXLogger")
        IO.Directory.CreateDirectory(f)
        Return f
    End Function

    ''' <summary>
    ''' Reads lines of the form name=value with both sides trimmed. Example: "Key = abc " sets
    ''' ApiKey to "abc".
    ''' </summary>
    Public Sub Muat()
        If sudahDimuat Then Return
        sudahDimuat = True
        Try
            ' --- konfigurasi ---
            Dim cfg = IO.Path.Combine(Folder(), "qslku.cfg")
            If IO.File.Exists(cfg) Then
                For Each baris In IO.File.ReadAllLines(cfg)
                    Dim i = baris.IndexOf("="c)
                    ' Skips lines with no '=' (index -1) or with nothing before it (index 0).
                    If i <= 0 Then Continue For
                    Dim nama = baris.Substring(0, i).Trim()
                    Dim nilai = baris.Substring(i + 1).Trim()
                    ' An empty Api value keeps the built-in address, but an empty Key clears the
                    ' key.
                    If nama = "Api" AndAlso nilai <> "" Then AlamatApi = nilai
                    If nama = "Key" Then ApiKey = nilai
                Next
            End If
            ' --- catatan terkirim ---
            Dim tx = IO.Path.Combine(Folder(), "qslku_terkirim.txt")
            If IO.File.Exists(tx) Then
                For Each baris In IO.File.ReadAllLines(tx)
                    ' Lines are trimmed so they match the keys that TandaiTerkirim writes one per
                    ' line.
                    If baris.Trim() <> "" Then terkirim.Add(baris.Trim())
                Next
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the whole file in the format Muat parses.
    ''' </summary>
    Public Sub SimpanPengaturan()
        Try
            IO.File.WriteAllText(IO.Path.Combine(Folder(), "qslku.cfg"),
                "Api=" & AlamatApi & vbCrLf & "Key=" & ApiKey & vbCrLf)
        Catch
        End Try
    End Sub

    Public Function SudahTerkirim(ByVal q As QsoKirim, ByVal kegiatanId As Integer) As Boolean
        Muat()
        Return terkirim.Contains(q.Kunci(kegiatanId))
    End Function

    Public Sub TandaiTerkirim(ByVal q As QsoKirim, ByVal kegiatanId As Integer)
        Dim k = q.Kunci(kegiatanId)
        ' Add returns False for a key already in the set, so no duplicate line is appended. The
        ' in-memory set is updated even if the file write fails.
        If terkirim.Add(k) Then
            Try
                IO.File.AppendAllText(IO.Path.Combine(Folder(), "qslku_terkirim.txt"), k & vbCrLf)
            Catch
            End Try
        End If
    End Sub

    ' --- pembuat JSON kecil (tanpa perlu library tambahan) ---
    Private Function Json(ByVal s As String) As String
        Dim sb As New StringBuilder("""")
        If s Is Nothing Then s = ""
        For Each c In s
            If c = """"c Then
                sb.Append("\""")
            ElseIf c = "\"c Then
                sb.Append("\\")
            ElseIf Char.IsControl(c) Then
                sb.Append(" ")
            Else
                sb.Append(c)
            End If
        Next
        sb.Append(""""c)
        Return sb.ToString()
    End Function

    ''' <summary>Kirim satu QSO; menyetel q.Status ("OK" / "GAGAL" / "DITOLAK")
    ''' dan q.Pesan dengan tanggapan QSLku.</summary>
    Public Sub KirimSatu(ByVal q As QsoKirim)
        Try
            ' amankan koneksi HTTPS (TLS 1.2), agar jalan di komputer lama
            System.Net.ServicePointManager.SecurityProtocol =
                System.Net.ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12

            ' Callsign, band and mode are upper-cased; date, time and RST values are sent as
            ' given.
            Dim isiJson = "{""api_key"": " & Json(ApiKey) &
                       ", ""opponent_callsign"": " & Json(q.KeCall.ToUpper()) &
                       ", ""qso_date"": " & Json(q.Tanggal) &
                       ", ""qso_time"": " & Json(q.Jam) &
                       ", ""band"": " & Json(q.Band.ToUpper()) &
                       ", ""mode"": " & Json(q.Mode.ToUpper()) &
                       ", ""rst_sent"": " & Json(q.RstSent) &
                       ", ""rst_rcvd"": " & Json(q.RstRcvd) & "}"
            Dim data = Encoding.UTF8.GetBytes(isiJson)

            Dim req = CType(WebRequest.Create(AlamatApi), HttpWebRequest)
            req.Method = "POST"
            req.ContentType = "application/json"
            req.Accept = "application/json"
            req.UserAgent = "SYRENIX-Logger"
            ' In milliseconds, so 20 seconds.
            req.Timeout = 20000
            req.ContentLength = data.Length
            Using s = req.GetRequestStream()
                s.Write(data, 0, data.Length)
            End Using

            Dim kode As Integer
            Dim isi As String
            ' HttpWebRequest throws WebException for error status codes. When a response exists,
            ' its code and body are read the same way, so the server's message for a 4xx or 5xx
            ' reaches the user. With no response, such as a timeout, the exception goes to the
            ' outer Catch.
            Try
                Using resp = CType(req.GetResponse(), HttpWebResponse)
                    kode = CInt(resp.StatusCode)
                    Using sr = New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                        isi = sr.ReadToEnd()
                    End Using
                End Using
            Catch ex As WebException When ex.Response IsNot Nothing
                Using resp = CType(ex.Response, HttpWebResponse)
                    kode = CInt(resp.StatusCode)
                    Using sr = New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                        isi = sr.ReadToEnd()
                    End Using
                End Using
            End Try

            ' --- baca tanggapan ---
            Dim sukses = Regex.IsMatch(isi, """success""\s*:\s*true")
            Dim mPesan = Regex.Match(isi, """message""\s*:\s*""((?:[^""\\]|\\.)*)""")
            Dim pesan = If(mPesan.Success, Regex.Unescape(mPesan.Groups(1).Value), "")

            ' The success flag wins over the status code. Next, 401 maps to GAGAL; anything else,
            ' including a 200 without the flag, maps to DITOLAK. Example: 404 with
            ' {"success":false,"message":"x"} gives DITOLAK with message "x".
            If sukses Then
                q.Status = "OK"
                q.Pesan = If(pesan <> "", pesan, "QSO berhasil dicatat.")
            ElseIf kode = 401 Then
                q.Status = "GAGAL"
                q.Pesan = If(pesan <> "", pesan, "API key tidak valid.")
            Else
                q.Status = "DITOLAK"
                q.Pesan = If(pesan <> "", pesan, "Ditolak server (kode " & kode & ").")
            End If
        Catch ex As Exception
            ' Covers connection failures and any other exception, including ones raised while
            ' building the request.
            q.Status = "GAGAL"
            q.Pesan = "Tidak bisa terhubung ke QSLku: " & ex.Message
        End Try
    End Sub
End Module
