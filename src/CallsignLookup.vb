Imports System.Net.Http
Imports System.Web.Script.Serialization

''' <summary>
''' Menyimpan hasil pencarian callsign.
''' </summary>
Public Class CallsignResult
    Public Property Ditemukan As Boolean = False
    Public Property Nama As String = ""
    Public Property Provinsi As String = ""
    Public Property Callsign As String = ""
    Public Property Tingkat As String = ""
    Public Property Status As String = ""
    Public Property MasaBerlaku As String = ""
    Public Property Organisasi As String = ""
    Public Property Kota As String = ""
    Public Property Alamat As String = ""
    Public Property PesanError As String = ""
End Class

''' <summary>
''' Modul untuk pencarian data callsign melalui API SKO (Sistem Komunikasi Orari).
''' </summary>
Partial Module CallsignLookup

    ''' <summary>
    ''' Composite format string whose {0} receives the normalized callsign. It is used only when the
    ''' app setting URL_API is absent.
    ''' </summary>
    Private Const URL_API As String = "https://lookup.example/aa/proxy.php?callsign={0}"

    ' HttpClient dibuat sekali dan digunakan ulang untuk efisiensi dan keandalan TLS/SSL
    Private ReadOnly httpClient As HttpClient = BuatHttpClient()

    Private Function BuatHttpClient() As HttpClient
        ' Aktifkan TLS 1.2 dan 1.1 agar koneksi HTTPS ke API diizinkan (penting untuk Windows 7)
        Try
            ' The flags are ORed into the current value, so protocols that were already enabled
            ' are kept. Any failure here is swallowed, so the client is still created.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or
                System.Net.SecurityProtocolType.Tls12 Or System.Net.SecurityProtocolType.Tls11
        Catch
        End Try

        Dim client As New HttpClient()
        ' When this 15-second limit is exceeded, SendAsync throws. The outer Catch in
        ' CariCallsignAsync turns that into PesanError.
        client.Timeout = TimeSpan.FromSeconds(15)
        Return client
    End Function

    ''' <summary>
    ''' Mencari data callsign melalui API SKO Orari.
    ''' </summary>
    Public Async Function CariCallsignAsync(callsign As String) As Task(Of CallsignResult)
        ' Callsign starts as the raw input so that failed lookups still report what was searched.
        ' On success it is overwritten with the server's value.
        Dim result As New CallsignResult()
        result.Callsign = callsign

        Try
            ' If() falls back to the constant when AppSettings returns Nothing. The input is
            ' trimmed and uppercased, so " yb0abc " becomes "YB0ABC". A Nothing callsign throws
            ' here and ends up in the outer Catch.
            Dim urlString As String = String.Format(If(Configuration.ConfigurationManager.AppSettings("URL_API"), URL_API), callsign.Trim().ToUpper())

            ' Buat request dan tambahkan User-Agent (Mencegah 403 Forbidden dari sisi server)
            Dim request As New HttpRequestMessage(HttpMethod.Get, urlString)
            request.Headers.UserAgent.ParseAdd("Mozilla/5.0")
            request.Headers.Accept.ParseAdd("application/json")

            ' Kirimkan request menggunakan HttpClient bersama
            Dim response As HttpResponseMessage = Await httpClient.SendAsync(request)

            ' The body is read before the status check because a 404 response still carries JSON
            ' that decides the message.
            Dim body As String = Await response.Content.ReadAsStringAsync()

            ' 200 = Ditemukan, 404 = Tidak ditemukan/Data belum tersedia
            If response.StatusCode <> System.Net.HttpStatusCode.OK AndAlso response.StatusCode <> System.Net.HttpStatusCode.NotFound Then
                ' Only 200 and 404 get past this point. A 500, for example, returns
                ' "InternalServerError" in the message.
                result.PesanError = "Server tidak merespons dengan benar (Kode: " & response.StatusCode.ToString() & ")"
                Return result
            End If

            Dim serializer As New JavaScriptSerializer()
            Dim json As Dictionary(Of String, Object)

            Try
                ' Parse errors and a top-level value that cannot become a dictionary, such as an
                ' array, both land in this Catch.
                json = serializer.DeserializeObject(body)
            Catch
                result.PesanError = "Data balasan dari server bukan format JSON yang valid."
                Return result
            End Try

            If json Is Nothing OrElse Not json.ContainsKey("success") Then
                result.PesanError = "Format JSON tidak dikenali."
                Return result
            End If

            Dim success As Boolean = False
            If json("success") IsNot Nothing Then
                ' A JSON true arrives as a Boolean whose ToString is "True", so it parses. A
                ' numeric 1 gives "1", which fails and leaves success False.
                Boolean.TryParse(json("success").ToString(), success)
            End If

            If Not success Then
                ' A non-null "extra" field separates an inactive callsign from one that is absent.
                If json.ContainsKey("extra") AndAlso json("extra") IsNot Nothing Then
                    result.PesanError = "Callsign sedang tidak aktif atau tidak ditemukan."
                Else
                    result.PesanError = "Data callsign tidak ditemukan di basis data SKO."
                End If
                Return result
            End If

            result.Ditemukan = True
            ' Any key the server omits yields an empty string through AmbilString rather than an
            ' error.
            result.Callsign = AmbilString(json, "call")
            result.Nama = AmbilString(json, "name")
            result.Provinsi = AmbilString(json, "qth") ' Provinsi/letak kota
            result.Tingkat = AmbilString(json, "category")
            result.Status = AmbilString(json, "type")
            result.MasaBerlaku = AmbilString(json, "valid_thru")
            result.Organisasi = "ORARI" ' Default untuk data lokal Indonesia di SKO
            ' "qth" fills both Provinsi and Kota. Alamat is never assigned, so it stays empty.
            result.Kota = AmbilString(json, "qth")

        Catch ex As Exception
            ' Any other exception, including timeouts and network errors, ends here with Ditemukan
            ' left False.
            result.PesanError = "Gagal mengambil data dari API: " & ex.Message
        End Try

        Return result
    End Function

    Private Function AmbilString(dict As Dictionary(Of String, Object), key As String) As String
        If dict.ContainsKey(key) AndAlso dict(key) IsNot Nothing Then
            ' Convert.ToString also handles numbers and booleans from the JSON, then surrounding
            ' spaces are removed.
            Return Convert.ToString(dict(key)).Trim()
        End If
        Return ""
    End Function

End Module
