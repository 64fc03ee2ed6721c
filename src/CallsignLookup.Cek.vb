' Looks up a callsign on a remote JSON service and turns the reply into a CallsignResult. The
' normalised callsign is put into URL_API and fetched with the shared httpClient. The reply is
' parsed into nested dictionaries and checked in a fixed order: a server "error" status first,
' then the "found" flag, then the fields of the "data" object read through AmbilString. Failures
' inside the Try never propagate; they come back as text in PesanError.
Imports System.Net.Http
Imports System.Threading.Tasks
Imports System.Web.Script.Serialization

Partial Module CallsignLookup

    Async Function CekCallsignAsync(callsign As String) As Task(Of CallsignResult)
        Dim hasil As New CallsignResult

        ' Normalising before the blank check means " yb0abc " is sent as "YB0ABC", and input of
        ' only spaces becomes empty and is rejected without a request.
        callsign = callsign.Trim().ToUpper()
        If String.IsNullOrWhiteSpace(callsign) Then
            hasil.PesanError = "Callsign kosong."
            Return hasil
        End If

        Try

            ' The current UTC tick count is added as an extra "_" parameter, so each request URL
            ' differs and a cached reply is not reused.
            Dim url As String = String.Format(URL_API, Uri.EscapeDataString(callsign)) &
                                "&_=" & DateTime.UtcNow.Ticks.ToString()

            Dim json As String = Await httpClient.GetStringAsync(url)

            Dim serializer As New JavaScriptSerializer()
            ' JavaScriptSerializer gives JSON objects back as Dictionary(Of String, Object), which
            ' is why the nested "data" value can be cast with TryCast below.
            Dim data = serializer.Deserialize(Of Dictionary(Of String, Object))(json)

            Dim status As String = If(data.ContainsKey("status"),
                                      Convert.ToString(data("status")), "")
            ' A server-reported error wins over the found flag, and the server's own message is
            ' used when one is present.
            If status = "error" Then
                hasil.PesanError = If(data.ContainsKey("message"),
                                      Convert.ToString(data("message")),
                                      "Terjadi kesalahan di server.")
                Return hasil
            End If

            ' A reply with no "found" key is treated as not found.
            Dim ditemukan As Boolean = If(data.ContainsKey("found"),
                                          Convert.ToBoolean(data("found")), False)

            If Not ditemukan Then
                hasil.PesanError = If(data.ContainsKey("message"),
                                      Convert.ToString(data("message")),
                                      "Callsign " & callsign & " tidak ditemukan.")
                Return hasil
            End If

            If data.ContainsKey("data") Then
                Dim d As Dictionary(Of String, Object) =
                        TryCast(data("data"), Dictionary(Of String, Object))
                If d IsNot Nothing Then
                    hasil.Nama = AmbilString(d, "nama")
                    hasil.Provinsi = AmbilString(d, "provinsi")
                    hasil.Callsign = AmbilString(d, "callsign")
                    hasil.Tingkat = AmbilString(d, "tingkat")
                    hasil.Status = AmbilString(d, "status")
                    hasil.MasaBerlaku = AmbilString(d, "masa_berlaku")
                    hasil.Organisasi = AmbilString(d, "organisasi")
                    hasil.Kota = AmbilString(d, "kota")
                    hasil.Alamat = AmbilString(d, "alamat")
                End If
            End If

            ' Success depends on content, not on the found flag: a reply with found=true but no
            ' usable "data" object leaves Nama and Provinsi blank, so Ditemukan is False.
            hasil.Ditemukan = Not String.IsNullOrWhiteSpace(hasil.Nama) OrElse
                              Not String.IsNullOrWhiteSpace(hasil.Provinsi)

            If Not hasil.Ditemukan Then
                hasil.PesanError = "Data ditemukan tapi Nama/Provinsi kosong."
            End If

        Catch ex1 As TaskCanceledException
            ' HttpClient reports a request timeout as TaskCanceledException, so it is caught ahead
            ' of the general handler.
            hasil.PesanError = "Koneksi timeout. Cek internet Anda."
        Catch ex2 As HttpRequestException
            Dim pesan As String = ex2.Message
            ' The inner exception may hold the underlying network cause, so its message is added
            ' after the outer one.
            If ex2.InnerException IsNot Nothing Then
                pesan &= " | " & ex2.InnerException.Message
            End If
            hasil.PesanError = "Gagal terhubung ke server: " & pesan
        Catch ex As Exception
            hasil.PesanError = "Error: " & ex.Message
        End Try

        Return hasil
    End Function

End Module
